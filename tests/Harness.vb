' Test harness: starts Form1 as Main does, behind the refusing licence stand-in, connects to the Sage 200
' stand-in, writes the workbook the jobs read (Excel_File_Path) and reads the log (LogFile.txt).
' Run one area's tests:  xvfb-run -a dotnet test -p:IntermediateOutputPath=obj/<me>/ -p:OutputPath=bin/<me>/ --filter "FullyQualifiedName~<Area>"
Imports System.IO.Compression
Imports System.Reflection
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
