' Issue 13: the login and the window's tabs: companies, settings, log, licence request.
Imports System.Reflection
Imports System.Windows.Forms
Imports ZenneTec

''' <summary>
''' Each test starts a form, calls its private event handlers by name with Invoke, and checks the
''' controls, the settings, the files written and the log.
''' </summary>
Public Class TabsTests

    ''' <summary>
    ''' The company file the tests expect the form to write in the test folder when the company path
    ''' setting is left alone.
    ''' </summary>
    Private ReadOnly CompanyFile As String = Path.Combine(Folder, "Companies.xml")

    Private Function CompanyNames() As List(Of String)
        ' Company names come in the order they appear in the data file, so index 0 and index 1 are
        ' the first and second companies.
        Return XDocument.Load("Sage200Data.xml").Root.Elements("Company").Select(Function(c) c.@Name).ToList()
    End Function

    <Fact>
    Public Sub LoginConnectsToTheCompanySettingAndOpensTheUploadsDisconnectClosesThem()
        Dim form As Form1 = StartForm()

        ' Each handler is called directly, with the form as sender and EventArgs.Empty.
        Invoke(form, "btnSageLogin_Click", form, EventArgs.Empty)
        ' The expected message names the first company in the data file.
        Assert.Equal("You are connected to " & CompanyNames()(0) & " and are ready to use the system", form.txtMessage.Text)
        Assert.True(form.btnUploadCustomers.Enabled)

        Invoke(form, "btnDisconnectAndStayIn_Click", form, EventArgs.Empty)
        Assert.Equal("Disconnected from Sage", form.txtMessage.Text)
        ' Disconnecting must disable the uploads again.
        Assert.False(form.btnUploadCustomers.Enabled)
        form.Dispose()
    End Sub

    ''' <summary>"Read Sage companies" asks first (MsgBox), so this calls the routine it runs on Yes.</summary>
    <Fact>
    Public Sub ReadingTheCompaniesWritesTheCompanyFileAndTheTabShowsItWithTheDefaultSelected()
        ' The Company setting is "1" only inside this Using block.
        Using ChangeSettings("Company", "1")
            ' Deleting the file first means the routine has to write it from scratch.
            File.Delete(CompanyFile)
            Dim form As Form1 = StartForm()

            Invoke(form, "CompSetSageCompDefaults")
            form.Dispose()
            ' A second form reads the new file at start, which is what the grid is checked
            ' against.
            form = StartForm()
            form.TabControl1.SelectedTab = form.TabPage3

            Dim rows = XDocument.Load(CompanyFile).Root.Elements("company").ToList()
            Assert.Equal(CompanyNames(), rows.Select(Function(r) r.Element("name").Value))
            ' Each row's path equals its position, 0 and 1.
            Assert.Equal({"0", "1"}, rows.Select(Function(r) r.Element("path").Value))
            Assert.All(rows, Sub(r) Assert.Equal("9998", r.Element("nominal").Value))
            ' The grid's empty new-row placeholder is skipped before comparing names.
            Assert.Equal(CompanyNames(), form.DataGridView1.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells("name").Value)))
            ' With Company "1", the second row is expected to be the current one.
            Assert.Equal(1, form.DataGridView1.CurrentRow.Index)
            form.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub SelectWritesTheRowsCompanyToTheSettingAndUpdateWritesTheGridsEdits()
        Using ChangeSettings("Company", "0")
            Dim form As Form1 = StartForm()
            Invoke(form, "CompSetSageCompDefaults")
            form.TabControl1.SelectedTab = form.TabPage3

            ' Focus moves as a user's clicks would, into the grid and then onto the button, before
            ' the handler runs.
            form.DataGridView1.Focus()
            form.DataGridView1.CurrentCell = form.DataGridView1.Rows(1).Cells(0)
            form.btnSelectComp.Focus()
            Invoke(form, "btnSelectComp_Click", form, EventArgs.Empty)
            ' Selecting row 1 must store its path, "1", as the Company setting.
            Assert.Equal("1", Setting("Company"))
            form.ConnectToSage(999)
            ' The message names the second company, showing the connection follows the newly saved
            ' setting.
            Assert.Equal("You are connected to " & CompanyNames()(1) & " and are ready to use the system", form.txtMessage.Text)

            ' Typed into a cell and ended with Enter, as a user does: the grid moves on and is not bound anew (issue 22).
            form.DataGridView1.Focus()
            form.DataGridView1.CurrentCell = form.DataGridView1.Rows(0).Cells("nominal")
            form.DataGridView1.BeginEdit(True)
            form.DataGridView1.EditingControl.Text = "4011"
            ' ProcessDialogKey is not public on Control, so reflection delivers Enter to the
            ' cell's editing control as a key press.
            GetType(Control).GetMethod("ProcessDialogKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.DataGridView1.EditingControl, {Keys.Enter})
            ' Enter ends the edit and moves the current cell down to row 1; the test expects the
            ' grid not to be reset to row 0.
            Assert.Equal(1, form.DataGridView1.CurrentCell.RowIndex)
            form.btnCompUpdate.Focus()
            Invoke(form, "btnCompUpdate_Click", form, EventArgs.Empty)
            ' The first company's nominal must now hold the typed value.
            Assert.Equal("4011", XDocument.Load(CompanyFile).Root.Elements("company").First().Element("nominal").Value)
            form.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub UpdateWhenTheGridCouldNotReadTheCompanyFileWritesNothing()
        Dim missing As String = Path.Combine(Folder, "NoCompanies.xml")
        ' The company path points at a file that does not exist, so the grid starts empty.
        Using ChangeSettings("Company_File_Path", missing)
            File.Delete(missing)
            Dim form As Form1 = StartForm()
            form.TabControl1.SelectedTab = form.TabPage3

            Invoke(form, "btnCompUpdate_Click", form, EventArgs.Empty)
            ' Update must not create the file from an empty grid.
            Assert.False(File.Exists(missing))
            form.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub TheSettingsTabShowsEverySettingAndSaveWritesThemToTheConfigFromWhichTheyAreReadBack()
        Using settings = ChangeSettings()
            Dim form As Form1 = StartForm()
            form.txtConfigSMTPHost.Text = ""
            ' The host box was blanked first, so this shows that entering the tab refills it from
            ' the settings.
            Invoke(form, "TabPage5_Enter", form, EventArgs.Empty)
            Assert.Equal(Setting("SMTP_Host"), form.txtConfigSMTPHost.Text)
            Assert.Equal(Setting("Excel_File_Path"), form.txtConfigExcelFilePath.Text)

            form.TabControl1.SelectedTab = form.TabPage5
            form.txtConfigSMTPPort.Focus()
            form.txtConfigSMTPPort.Text = "2526"
            ' Despite its name, this box is expected to be saved as the Company key.
            form.txtConfigSageInstallFolder.Text = "1"
            ' Checked boxes are expected to be saved as "Yes".
            form.chkSendEmails.Checked = True
            form.chkConfigSMTPUseSSL.Checked = True
            form.btnSaveConfig.Focus()
            Invoke(form, "btnSaveConfig_Click", form, EventArgs.Empty)

            Assert.Equal("Configuration Settings Updated", form.txtMessage.Text)
            ' Reads the config file as XML and maps each appSettings add element's key to its
            ' value.
            Dim saved = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile).Root.Element("appSettings").Elements("add").ToDictionary(Function(a) a.@key, Function(a) a.@value)
            For Each pair In {("SMTP_Port", "2526"), ("Company", "1"), ("Send_Emails_YN", "Yes"), ("SMTP_Use_SSL", "Yes"), ("SMTP_Host", form.txtConfigSMTPHost.Text)}
                Assert.Equal(pair.Item2, saved(pair.Item1))
                ' Both the file on disk and the setting the program reads back must hold the new
                ' value.
                Assert.Equal(pair.Item2, Setting(pair.Item1))
            Next
            form.Dispose()
        End Using
    End Sub

    ''' <summary>The settings are read at the start (GetAppSettings), which adds the keys first.</summary>
    <Fact>
    Public Sub MissingSmtpPasswordAndSslKeysAreAddedToTheConfig()
        ' Both keys are given Nothing, so the form starts without them in the config.
        Using settings = ChangeSettings("SMTP_Password", Nothing, "SMTP_Use_SSL", Nothing)
            NewLog()
            Dim form As Form1 = StartForm()

            Assert.Equal("password", Setting("SMTP_Password"))
            Assert.Equal("No", Setting("SMTP_Use_SSL"))
            Assert.Contains("Configuration Settings updated and missing keys added", Log())
            form.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub DroppingAWorkbookSavesItAsTheExcelFileAndAnyOtherFileIsRefused()
        Using settings = ChangeSettings()
            Directory.CreateDirectory(Folder)
            Dim other As String = Path.GetFullPath(Path.Combine(Folder, "Dropped.csv"))
            Dim book As String = Path.GetFullPath(Path.Combine(Folder, "Dropped.xlsx"))
            ' Both files are empty; the test expects the .xlsx to be accepted and the .csv refused
            ' all the same.
            File.WriteAllText(other, "") : File.WriteAllText(book, "")
            Dim form As Form1 = StartForm()
            Dim shown As New List(Of String)

            ' Message boxes are answered OK and their texts collected, so the drop handler does
            ' not wait for a user.
            Using AnswerMessageBoxes(DialogResult.OK, shown)
                For Each dropped As String In {other, book}
                    ' The file-drop data holds a single path.
                    Dim data As New DataObject(DataFormats.FileDrop, {dropped})
                    Invoke(form, "Form1_DragDrop", form, New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.All))
                Next
            End Using

            ' The refusal comes first because the .csv is dropped first.
            Assert.Equal({"Not a valid Excel file.", "Excel file location changed to " & book}, shown)
            Assert.Equal(book, Setting("Excel_File_Path"))
            Assert.Equal(book, form.txtConfigExcelFilePath.Text)
            form.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub TheLogTabShowsTheLogToItsEndAndStartsANewOne()
        NewLog()
        Dim form As Form1 = StartForm()
        form.WriteLog("Customer C001 created", "No", "Customers", "SUCCESS")

        Assert.Equal(Log(), form.txtDisplayLog.Text)
        ' The caret is expected at the end of the shown log.
        Assert.Equal(form.txtDisplayLog.TextLength, form.txtDisplayLog.SelectionStart)

        Dim oldLogs As String = Path.Combine(Folder, "Old Logs")
        ' The archive folder is cleared so that Single finds only this test's archive.
        If Directory.Exists(oldLogs) Then Directory.Delete(oldLogs, True)
        Invoke(form, "btnStartNewLogFile_Click", form, EventArgs.Empty)
        ' Starting a new log moves the old one into Old Logs as a LogFile_*.txt file.
        Assert.Contains("Customer C001 created", File.ReadAllText(Directory.GetFiles(oldLogs, "LogFile_*.txt").Single()))
        Assert.DoesNotContain("Customer C001 created", Log())
        ' The display is expected to begin with the new log's text.
        Assert.StartsWith(Log(), form.txtDisplayLog.Text)
        Assert.Contains("New log file created", form.txtDisplayLog.Text)
        form.Dispose()
    End Sub

    ''' <summary>With no log yet, and when the archive's name is taken (a new log started within the same second).</summary>
    <Fact>
    Public Sub ANewLogStartsWithNoLogAndWhenTheArchiveNameIsTaken()
        NewLog()
        Dim form As Form1 = StartForm()
        Dim oldLogs As String = Path.Combine(Folder, "Old Logs")
        If Directory.Exists(oldLogs) Then Directory.Delete(oldLogs, True)
        ' The log file is removed to test starting a new log when none exists.
        File.Delete(LogPath)

        Invoke(form, "btnStartNewLogFile_Click", form, EventArgs.Empty)
        Assert.Contains("New log file created", Log())
        form.WriteLog("Customer C001 created", "No", "Customers", "SUCCESS")
        For Each second As Date In {Now, Now.AddSeconds(1), Now.AddSeconds(2)}
            ' Archive names stamped with this second and the next two are taken in advance, so the
            ' form must pick another name and leave these three untouched.
            File.WriteAllText(Path.Combine(oldLogs, "LogFile_" & Format(second, "yyyyMMddHHmmss") & ".txt"), "earlier")
        Next
        Invoke(form, "btnStartNewLogFile_Click", form, EventArgs.Empty)
        ' Exactly one archive holds the entry written after the first new log.
        Assert.Single(Directory.GetFiles(oldLogs, "LogFile_*.txt").Where(Function(f) File.ReadAllText(f).Contains("Customer C001 created")))
        Assert.Equal(3, Directory.GetFiles(oldLogs, "LogFile_*.txt").Count(Function(f) File.ReadAllText(f) = "earlier"))
        Assert.DoesNotContain("Customer C001 created", Log())
        form.Dispose()
    End Sub

    <Fact>
    Public Sub ErrorsOnlyShowsTheLinesWithErrorFailOrLoadLimitEachAfterABlankLine()
        NewLog()
        Dim form As Form1 = StartForm()
        For Each line As String In {"Customer C001 created", "Error in Function : ConnectToSage", "Supplier S1 failed", "Row 3 FAIL", "Load limit reached"}
            form.WriteLog(line)
        Next

        ' Checking the box alone is expected to filter the display.
        form.ChkShowErrorLinesOnly.Checked = True

        ' Splits on both CRLF and LF so the check does not depend on the line ending.
        Dim shown As String() = form.txtDisplayLog.Text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal("Showing Log File with Error Lines only", shown(0))
        ' Each kept line follows a blank line, and only its last "|" field is compared. "License
        ' Failed" comes from the refused licence at start. "failed" and "FAIL" are both kept,
        ' while "Customer C001 created" is dropped.
        Assert.Equal({"", "License Failed", "", "Error in Function : ConnectToSage", "", "Supplier S1 failed", "", "Row 3 FAIL", "", "Load limit reached"},
                     shown.Skip(1).Select(Function(l) If(l = "", "", l.Split("|"c).Last().Trim())))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub SearchSelectsTheNextMatchEachTimeAndSaysTextNotFoundAtTheEnd()
        Dim form As Form1 = StartForm()
        form.txtDisplayLog.Text = "Customer C001" & vbCrLf & "customer C002"
        ' The search text differs in case from both entries.
        form.txtSearchText.Text = "CUSTOMER"
        Dim shown As New List(Of String)

        Invoke(form, "btnLogSearch_Click", form, EventArgs.Empty)
        ' The first match starts at 0 and is 8 characters long.
        Assert.Equal((0, 8), (form.txtDisplayLog.SelectionStart, form.txtDisplayLog.SelectionLength))
        Invoke(form, "btnLogSearch_Click", form, EventArgs.Empty)
        ' "Customer C001" plus CRLF is 15 characters, so the second match starts at 15.
        Assert.Equal((15, 8), (form.txtDisplayLog.SelectionStart, form.txtDisplayLog.SelectionLength))
        Using AnswerMessageBoxes(DialogResult.OK, shown)
            ' Searching past the last match shows "Text Not found" and clears the search box.
            Invoke(form, "btnLogSearch_Click", form, EventArgs.Empty)
        End Using

        Assert.Equal({"Text Not found"}, shown)
        Assert.Equal("", form.txtSearchText.Text)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub TheLicenceRequestTabFillsTheMachineAndBuildsTheRequest()
        NewLog()
        Dim form As Form1 = StartForm()
        ' Entering the tab fills in the machine name and the OS version.
        Invoke(form, "TabPage6_Enter", form, EventArgs.Empty)
        Assert.Equal(Environment.MachineName, form.txtLicenseMachineName.Text)
        Assert.Equal(Environment.OSVersion.ToString(), form.txtLicenseOS.Text)

        form.txtLicenseCompName.Text = "Acme Ltd"
        Dim shown As New List(Of String)
        Using AnswerMessageBoxes(DialogResult.OK, shown)
            Try
                Invoke(form, "btnRequestLicense_Click", form, EventArgs.Empty)
            Catch ex As Reflection.TargetInvocationException When TypeOf ex.InnerException Is System.ComponentModel.Win32Exception
                ' No mail program here for the mailto: link; the program leaves that to its thread exception handler.
            End Try
        End Using

        Assert.Contains("Company Name: Acme Ltd" & vbCrLf, form.txtLicenseRequestMessage.Text)
        Assert.Contains("Machine Name: " & Environment.MachineName & vbCrLf, form.txtLicenseRequestMessage.Text)
        Assert.Single(shown)
        ' The request text is expected on the clipboard, the message box is expected once, and the
        ' request is expected in the log.
        Assert.Equal(form.txtLicenseRequestMessage.Text, Clipboard.GetText())
        Assert.Contains("Company Name: Acme Ltd", Log())
        form.Dispose()
    End Sub

End Class
