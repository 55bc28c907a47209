' Issue 12: the unattended run (command line), Exit, the workbook's backup and the e-mail, against a local SMTP listener.
Imports netDumbster.smtp
Imports ZenneTec

Public Class UnattendedTests

    ''' <summary>
    ''' SafeCopies and OldLogs sit under the shared test Folder. The tests delete them before each
    ''' run, so the Single and Count checks see only files made by the code under test.
    ''' </summary>
    Private ReadOnly SafeCopies As String = Path.Combine(Folder, "Safe Copies")
    Private ReadOnly OldLogs As String = Path.Combine(Folder, "Old Logs")

    ''' <summary>A local SMTP listener on a free port, with SMTP_Port pointed at it while in use.</summary>
    Private Class Mailbox
        Implements IDisposable
        ''' <summary>
        ''' VB runs field initializers in declaration order. The server must be started before the
        ''' next field reads its port; swapping the two lines would read the Configuration of
        ''' Nothing.
        ''' </summary>
        Private ReadOnly server As SimpleSmtpServer = SimpleSmtpServer.Start()
        ''' <summary>
        ''' Pointing SMTP_Port at the listener's own port is what routes the form's mail here
        ''' instead of to a real server.
        ''' </summary>
        Private ReadOnly settings As IDisposable = ChangeSettings("SMTP_Port", server.Configuration.Port.ToString())
        Public ReadOnly Property ReceivedEmail As SmtpMessage()
            Get
                Return server.ReceivedEmail
            End Get
        End Property
        ''' <summary>
        ''' Dispose stops the listener before disposing the settings override. The tests dispose the
        ''' Mailbox at End Using, after their assertions have read ReceivedEmail.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            server.Stop()
            settings.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Only the first message part is read, so body assertions see only that part's text.
    ''' </summary>
    Private Function Body(message As SmtpMessage) As String
        Return message.MessageParts(0).BodyData
    End Function

    ''' <summary>Starts Form1 as Main does with the given command line; an earlier run's log is there to be moved.</summary>
    Private Function Run(ParamArray args As String()) As Form1
        ' The log is seeded with "earlier run" and OldLogs is removed, so a test can check that
        ' the old log was archived there and the current log restarted.
        NewLog()
        File.WriteAllText(LogPath, "earlier run" & Environment.NewLine)
        If Directory.Exists(OldLogs) Then Directory.Delete(OldLogs, True)
        ' The command line must be in place before Show, because Show raises the form's Load,
        ' where the parameters are read.
        SetCommandLine(args)
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    <Fact>
    Public Sub AnyOtherCountOfParametersIsLoggedMailedWhenMailIsOnAndEndsTheProgram()
        ' Emails are switched on so the wrong-count path has something to mail. Two parameters are
        ' passed against the five required, and that count appears in the logged text.
        Using settings = ChangeSettings("Send_Emails_YN", "Yes"), mail As New Mailbox()
            Dim form As Form1 = Run(WorkbookPath, "customers")

            Assert.Contains("Incorrect number of command line parameters (2) provided. Should be 5.", Log())
            Assert.Contains("Incorrect number of command line parameters (2)", Body(mail.ReceivedEmail.Single()))
            ' IsDisposed shows that the form closed itself and did not wait for a user.
            Assert.True(form.IsDisposed)
        End Using
    End Sub

    ''' <summary>
    ''' "no" and blank send nothing, "yes" mails support@localhost, and an address mails that
    ''' address. The expected recipient is in lower case although the parameter is mixed case.
    ''' </summary>
    <Theory>
    <InlineData("no", "")>
    <InlineData("", "")>
    <InlineData("yes", "support@localhost")>
    <InlineData("Night@Localhost", "night@localhost")>
    Public Sub FiveParametersBehindTheRefusedLicenceStartANewLogAndMailAsParameter4Says(parameter4 As String, mailedTo As String)
        Using mail As New Mailbox()
            ' The arguments are the workbook, the option list, "no" for parameter 3, the mail
            ' choice under test, and "0" for parameter 5.
            Dim form As Form1 = Run(WorkbookPath, "customers", "no", parameter4, "0")

            Assert.Contains("License Failed", Log())
            Assert.DoesNotContain("earlier run", Log())
            ' Single requires exactly one archived log file, and that file must hold the seeded
            ' text.
            Assert.Contains("earlier run", File.ReadAllText(Directory.GetFiles(OldLogs, "LogFile_*.txt").Single()))
            ' Joining the first To address of each message yields "" when nothing arrived. One
            ' equality therefore covers both the no-mail and the one-mail cases.
            Assert.Equal(mailedTo, String.Join(",", mail.ReceivedEmail.Select(Function(m) m.ToAddresses(0).Address)))
            Assert.All(mail.ReceivedEmail, Sub(m) Assert.Contains("License Failed", Body(m)))
            Assert.True(form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub FiveParametersStartANewLogWhenARunInTheSameSecondTookTheArchiveName()
        ' Run is not used here because OldLogs must already exist and hold files before the form
        ' starts.
        NewLog()
        File.WriteAllText(LogPath, "earlier run" & Environment.NewLine)
        If Directory.Exists(OldLogs) Then Directory.Delete(OldLogs, True)
        Directory.CreateDirectory(OldLogs)
        ' Archive names are taken for this second and the next two, in yyyyMMddHHmmss form, for
        ' example LogFile_ followed by 8 date digits and 140307. The run must still archive the
        ' earlier log without overwriting any of the three.
        For Each second As Date In {Now, Now.AddSeconds(1), Now.AddSeconds(2)}
            File.WriteAllText(Path.Combine(OldLogs, "LogFile_" & Format(second, "yyyyMMddHHmmss") & ".txt"), "same second")
        Next
        SetCommandLine(WorkbookPath, "customers", "no", "no", "0")
        Dim form As New Form1()
        Dim shown As New List(Of String)
        ' Any message box is answered OK and its text recorded in shown. The empty check below
        ' proves the unattended run raised none.
        Using AnswerMessageBoxes(Windows.Forms.DialogResult.OK, shown)
            form.Show()
        End Using

        Assert.Empty(shown)
        Assert.Contains("License Failed", Log())
        Assert.Single(Directory.GetFiles(OldLogs, "LogFile_*.txt").Where(Function(f) File.ReadAllText(f).Contains("earlier run")))
        ' Three untouched "same second" files mean no pre-existing archive was overwritten.
        Assert.Equal(3, Directory.GetFiles(OldLogs, "LogFile_*.txt").Count(Function(f) File.ReadAllText(f) = "same second"))
        Assert.True(form.IsDisposed)
    End Sub

    ''' <summary>Form1_Load's five-parameter branch stops at the refused licence, so this calls the steps it takes behind
    ''' it, in its order: parameter 1 as Excel_File_Path, the company, each option, the setting back, the backup, the mail.</summary>
    <Fact>
    Public Sub BehindTheLicenceTheRunUsesParameter1RunsEachOptionInOrderSetsTheWorkbookBackAndBacksItUp()
        Using settings = ChangeSettings(), mail As New Mailbox()
            Dim configured As String = Setting("Excel_File_Path")
            Dim night As String = Path.Combine(Folder, "Night.xlsx")
            ' Night.xlsx holds C131 and the configured workbook then gets C132. A log showing C131
            ' but not C132 proves the run read parameter 1's file.
            UseWorkbook(New Sheet("Customers", "AccountRef", "Name").Row("C131", "Night Owls Ltd"))
            File.Copy(WorkbookPath, night, True)
            UseWorkbook(New Sheet("Customers", "AccountRef", "Name").Row("C132", "Day Larks Ltd"))
            If Directory.Exists(SafeCopies) Then Directory.Delete(SafeCopies, True)
            NewLog()
            Dim form As Form1 = StartForm()
            ' SendEmails is set directly on the form so that the closing SendEmail call delivers
            ' the one message checked at the end.
            SetField(form, "SendEmails", True)

            Invoke(form, "UpdateExcelLocation", night)
            Assert.Equal(night, Setting("Excel_File_Path"))
            ' Per the Parameter5 test, 999 means the Company setting rather than a fixed company
            ' number.
            form.ConnectToSage(999)
            ' "nightly" is not a valid option and sits between two valid ones. The order checks
            ' below show it is logged as FAIL and the run still goes on to customers.
            For Each name As String In "suppliers,nightly,customers".Split(","c)
                RunOption(form, name)
            Next
            ' The configured path is written back before the backup, so the setting is left as it
            ' was found.
            Invoke(form, "UpdateExcelLocation", configured)
            form.DisconnectSage()
            ' The backup is given the night workbook, so the copy is named Night_ plus a stamp.
            Invoke(form, "BackupExcelFile", night)
            ' EmailStr is the body the form built up during the run, sent as the single message.
            Invoke(form, "SendEmail", Field(form, "EmailStr").ToString())

            Dim text As String = Log()
            Assert.True(text.IndexOf("Starting loading Suppliers") < text.IndexOf("Invalid upload type ""nightly"" specified"))
            Assert.True(text.IndexOf("Invalid upload type ""nightly"" specified") < text.IndexOf("Starting loading Customers"))
            Assert.Matches("\| FAIL \|.*Invalid upload type ""nightly""", text)
            Assert.Equal(configured, Setting("Excel_File_Path"))
            Assert.Contains("| Customers | INFO | C131 |", text)
            Assert.DoesNotContain("C132", text)
            Assert.Single(Directory.GetFiles(SafeCopies, "Night_*.xlsx"))
            Assert.Contains("Excel File Backed up to safe copies", Body(mail.ReceivedEmail.Single()))
        End Using
    End Sub

    <Fact>
    Public Sub ExitDisconnectsBacksTheWorkbookUpMailsTheLogAndCloses()
        Using settings = ChangeSettings("Send_Emails_YN", "Yes"), mail As New Mailbox()
            UseWorkbook(New Sheet("Customers", "AccountRef"))
            If Directory.Exists(SafeCopies) Then Directory.Delete(SafeCopies, True)
            NewLog()
            Dim form As Form1 = Connect()

            ' The handler is called directly; the checks show Exit disconnects, backs up, mails
            ' and closes the form.
            Invoke(form, "btnExit_Click", form, EventArgs.Empty)

            Assert.Contains("Disconnected from Sage", Log())
            ' The copy is named after the workbook, Upload, with a stamp added, and the original
            ' still exists after Exit here.
            Assert.Single(Directory.GetFiles(SafeCopies, "Upload_*.xlsx"))
            Assert.True(File.Exists(WorkbookPath))
            Assert.Contains("Excel File Backed up to safe copies", Body(mail.ReceivedEmail.Single()))
            Assert.True(form.IsDisposed)
        End Using
    End Sub

    ''' <summary>Parameter 3: yes deletes the workbook after its backup, no keeps it; blank leaves it to Delete_Excel_On_Exit.</summary>
    <Theory>
    <InlineData(True, "No", True)>
    <InlineData(False, "No", False)>
    <InlineData(False, "Yes", True)>
    Public Sub TheBackupCopiesTheWorkbookWithADateStampAndDeletesItWhenParameter3OrTheSettingSays(parameter3 As Boolean, setting As String, deleted As Boolean)
        ' A True flag deletes even when the setting says No; a False flag defers to the setting,
        ' so only Yes deletes.
        Using ChangeSettings("Delete_Excel_On_Exit", setting)
            UseWorkbook(New Sheet("Customers", "AccountRef"))
            If Directory.Exists(SafeCopies) Then Directory.Delete(SafeCopies, True)
            Dim form As Form1 = StartForm()
            SetField(form, "ExcelDeleteOnExit", parameter3)

            Invoke(form, "BackupExcelFile", WorkbookPath)

            Dim copy As String = Directory.GetFiles(SafeCopies).Single()
            ' The pattern is Upload_, today's yyyyMMdd and six more digits (HHmmss, such as
            ' 143005), then .xlsx.
            Assert.Matches("Upload_" & Format(Now, "yyyyMMdd") & "\d{6}\.xlsx$", copy)
            Assert.Equal(Not deleted, File.Exists(WorkbookPath))
            form.Dispose()
        End Using
    End Sub

    ''' <summary>Parameter 5: blank connects to the Company setting (999), a number to that company.</summary>
    <Theory>
    <InlineData(999, "1", 1)>
    <InlineData(0, "1", 0)>
    Public Sub Parameter5BlankTakesTheCompanySettingANumberThatCompany(companyNumber As Integer, setting As String, connected As Integer)
        Using ChangeSettings("Company", setting)
            ' c.@Name is VB's XML attribute axis, so names lists each Company's Name attribute in
            ' file order.
            Dim names = XDocument.Load("Sage200Data.xml").Root.Elements("Company").Select(Function(c) c.@Name).ToList()
            Dim form As Form1 = StartForm()

            form.ConnectToSage(companyNumber)

            Assert.StartsWith("You are connected to " & names(connected), form.txtMessage.Text)
            form.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub TestEmailSendsOneMessageThroughTheSmtpSettings()
        Using mail As New Mailbox()
            Dim form As Form1 = StartForm()

            ' Single below requires exactly one message from one click.
            Invoke(form, "btnTestEmail_Click", form, EventArgs.Empty)

            Dim message As SmtpMessage = mail.ReceivedEmail.Single()
            Assert.Equal("e2s@localhost", message.FromAddress.Address)
            Assert.Equal("support@localhost", message.ToAddresses.Single().Address)
            Assert.Equal("EMail from E2S", message.Subject)
            Assert.Equal("Test email", Body(message))
            Assert.Equal("Email sent", form.txtMessage.Text)
            form.Dispose()
        End Using
    End Sub

    ''' <summary>With SMTP_Use_SSL Yes the code logs in and asks for SSL, which the plain listener refuses: logged, not thrown.</summary>
    <Fact>
    Public Sub AFailedSendIsLoggedNotThrown()
        Using settings = ChangeSettings("SMTP_Use_SSL", "Yes"), mail As New Mailbox()
            NewLog()
            Dim form As Form1 = StartForm()

            ' SendEmail is called straight, without the Send_Emails_YN switch this test leaves
            ' unchanged.
            Invoke(form, "SendEmail", "body")

            Assert.Empty(mail.ReceivedEmail)
            ' The logged line must carry ERROR and the SmtpException type name, so the failure is
            ' recorded rather than raised.
            Assert.Matches("\| ERROR \|.*System.Net.Mail.SmtpException", Log())
            Assert.Equal("Error sending email - check log for details", form.txtMessage.Text)
            form.Dispose()
        End Using
    End Sub

End Class
