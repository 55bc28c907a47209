' Test harness: starts Form1 as Main does, behind the refusing licence stand-in, connects to the Sage 200
' stand-in, writes the workbook the jobs read (Excel_File_Path) and reads the log (LogFile.txt).
' Run one area's tests:  MONO_IOMAP=all xvfb-run -a dotnet test -p:IntermediateOutputPath=obj/<me>/ -p:OutputPath=bin/<me>/ --filter "FullyQualifiedName~<Area>"
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security
Imports ZenneTec

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness

    Public Const Folder As String = "E2S"
    Public ReadOnly WorkbookPath As String = Path.Combine(Folder, "Upload.xlsx")
    Public ReadOnly LogPath As String = Path.Combine(Folder, "LogFile.txt")

    ''' <summary>Sets the command line the program reads through My.Application.CommandLineArgs.</summary>
    Public Sub SetCommandLine(ParamArray args As String())
        Dim myProject As Type = GetType(Form1).Assembly.GetType("ZenneTec.My.MyProject")
        Dim app As Object = myProject.GetProperty("Application", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        app.GetType().GetProperty("InternalCommandLine", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(app, New ObjectModel.ReadOnlyCollection(Of String)(args))
    End Sub

    ''' <summary>Creates and shows Form1 as Main does, by hand (no parameters): Form1_Load runs the licence check.</summary>
    Public Function StartForm() As Form1
        SetCommandLine()
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    ''' <summary>Starts the form and connects to a company of the stand-in, as the login does behind the licence.</summary>
    Public Function Connect(Optional company As Integer = 0) As Form1
        Dim form As Form1 = StartForm()
        form.ConnectToSage(company)
        Return form
    End Function

    ''' <summary>Calls one of Form1's own routines or handlers by name (most are Private).</summary>
    Public Function Invoke(form As Form1, name As String, ParamArray args As Object()) As Object
        Return GetType(Form1).GetMethod(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, args)
    End Function

    ''' <summary>Runs an upload the way the unattended run does.</summary>
    Public Sub RunOption(form As Form1, optionName As String)
        Invoke(form, "RunSageProcess", optionName)
    End Sub

    Public Function Field(form As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    Public Sub SetField(form As Form1, name As String, value As Object)
        GetType(Form1).GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, value)
    End Sub

    <DllImport("__Internal")>
    Private Function mono_runtime_set_main_args(argc As Integer, argv As IntPtr()) As Integer
    End Function

    ''' <summary>The program saves settings to OpenExeConfiguration(Application.ExecutablePath): under the test runner that is
    ''' the test host's own config (without these keys), not the test assembly's that ConfigurationManager.AppSettings reads.
    ''' This makes Application.ExecutablePath (on Mono the process's first argument) name the test assembly, so the program
    ''' writes the file it reads, as ZenneTec.exe writes ZenneTec.exe.config. Returns that config file's path.</summary>
    Public Function UseOwnConfig() As String
        Dim config As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        If Windows.Forms.Application.ExecutablePath <> Path.ChangeExtension(config, Nothing) Then
            Dim arg As IntPtr = Marshal.StringToHGlobalAnsi(Path.ChangeExtension(config, Nothing))
            mono_runtime_set_main_args(1, {arg})
            Marshal.FreeHGlobal(arg)
        End If
        Return config
    End Function

    ''' <summary>The program's own ConfigurationManager (stubs/Configuration): it hides the library's in the program, and
    ''' makes the name ambiguous here.</summary>
    Private ReadOnly ProgramConfigurationManager As Type = GetType(Form1).Assembly.GetType("System.Configuration.ConfigurationManager")

    ''' <summary>A setting as the program reads it.</summary>
    Public Function Setting(key As String) As String
        Return DirectCast(ProgramConfigurationManager.GetProperty("AppSettings").GetValue(Nothing), Specialized.NameValueCollection)(key)
    End Function

    ''' <summary>Has the program read its settings anew, through its own RefreshSection.</summary>
    Private Sub RefreshSettings()
        ProgramConfigurationManager.GetMethod("RefreshSection").Invoke(Nothing, {"appSettings"})
    End Sub

    ''' <summary>Sets appSettings (key, value, key, value …; a value Nothing removes the key) in the config the program
    ''' reads and writes; disposing puts the file back as it was.</summary>
    Public Function ChangeSettings(ParamArray keyValues As String()) As IDisposable
        Dim config As String = UseOwnConfig()
        Dim restore As New SavedFile(config)
        Dim doc As XDocument = XDocument.Load(config)
        Dim settings As XElement = doc.Root.Element("appSettings")
        For i As Integer = 0 To keyValues.Length - 1 Step 2
            Dim key As String = keyValues(i)
            Dim add As XElement = settings.Elements("add").FirstOrDefault(Function(a) a.@key = key)
            If add Is Nothing Then add = New XElement("add", New XAttribute("key", key)) : settings.Add(add)
            If keyValues(i + 1) Is Nothing Then add.Remove() Else add.@value = keyValues(i + 1)
        Next
        doc.Save(config)
        RefreshSettings()
        Return restore
    End Function

    Private Class SavedFile
        Implements IDisposable
        Private ReadOnly file As String, text As String
        Public Sub New(file As String)
            Me.file = file : text = IO.File.ReadAllText(file)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            IO.File.WriteAllText(file, text)
            RefreshSettings()
        End Sub
    End Class

    ''' <summary>While in use, answers each message box the program shows (MsgBox blocks) with the given button and
    ''' adds its text to shown.</summary>
    Public Function AnswerMessageBoxes(answer As Windows.Forms.DialogResult, shown As List(Of String)) As IDisposable
        Dim timer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       shown.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                       box.DialogResult = answer
                                   Next
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>Starts an empty log, so a test reads only its own lines.</summary>
    Public Sub NewLog()
        Directory.CreateDirectory(Folder)
        File.Delete(LogPath)
    End Sub

    Public Function Log() As String
        Return If(File.Exists(LogPath), File.ReadAllText(LogPath), "")
    End Function

    ''' <summary>A sheet of the workbook: its name, its header row and its rows (String, numbers, Date, Nothing for empty).</summary>
    Public Class Sheet
        Public ReadOnly Name As String
        Public ReadOnly Rows As New List(Of Object())

        Public Sub New(name As String, ParamArray header As String())
            Me.Name = name
            Rows.Add(header)
        End Sub

        Public Function Row(ParamArray values As Object()) As Sheet
            Rows.Add(values)
            Return Me
        End Function
    End Class

    ''' <summary>Writes the workbook at Excel_File_Path (.xlsx) with the given sheets.</summary>
    Public Sub UseWorkbook(ParamArray sheets As Sheet())
        Directory.CreateDirectory(Folder)
        File.Delete(WorkbookPath)
        Using zip As ZipArchive = ZipFile.Open(WorkbookPath, ZipArchiveMode.Create)
            Dim names = Enumerable.Range(1, sheets.Length)
            Part(zip, "[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/styles.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.styles+xml""/>" &
                 String.Concat(names.Select(Function(i) "<Override PartName=""/xl/worksheets/sheet" & i & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>")) & "</Types>")
            Part(zip, "_rels/.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""r1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
            Part(zip, "xl/workbook.xml", "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets>" &
                 String.Concat(names.Select(Function(i) "<sheet name=""" & SecurityElement.Escape(sheets(i - 1).Name) & """ sheetId=""" & i & """ r:id=""s" & i & """/>")) & "</sheets></workbook>")
            Part(zip, "xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""st"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/styles"" Target=""styles.xml""/>" &
                 String.Concat(names.Select(Function(i) "<Relationship Id=""s" & i & """ Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet" & i & ".xml""/>")) & "</Relationships>")
            Part(zip, "xl/styles.xml", "<styleSheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><fonts count=""1""><font/></fonts><fills count=""1""><fill/></fills><borders count=""1""><border/></borders><cellStyleXfs count=""1""><xf/></cellStyleXfs><cellXfs count=""2""><xf numFmtId=""0""/><xf numFmtId=""14"" applyNumberFormat=""1""/></cellXfs></styleSheet>")
            For Each i As Integer In names
                Part(zip, "xl/worksheets/sheet" & i & ".xml", "<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" &
                     String.Concat(sheets(i - 1).Rows.Select(Function(r) "<row>" & String.Concat(r.Select(AddressOf Cell)) & "</row>")) & "</sheetData></worksheet>")
            Next
        End Using
    End Sub

    Private Function Cell(value As Object) As String
        If value Is Nothing Then Return "<c/>"
        If TypeOf value Is Date Then Return "<c s=""1""><v>" & CDate(value).ToOADate().ToString(Globalization.CultureInfo.InvariantCulture) & "</v></c>"
        If TypeOf value Is String Then Return "<c t=""inlineStr""><is><t>" & SecurityElement.Escape(CStr(value)) & "</t></is></c>"
        Return "<c><v>" & Convert.ToDouble(value).ToString(Globalization.CultureInfo.InvariantCulture) & "</v></c>"
    End Function

    Private Sub Part(zip As ZipArchive, name As String, xml As String)
        Using writer As New StreamWriter(zip.CreateEntry(name).Open())
            writer.Write(xml)
        End Using
    End Sub

End Module
