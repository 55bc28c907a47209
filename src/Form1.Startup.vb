' Starts the form in one of two modes and manages its Sage connection. On load it validates the
' licence and copies each licensed feature bit into a shared Boolean flag. With no command line
' arguments it sets up the form for manual use. With arguments it runs a batch: it checks five
' arguments, may point the Excel path setting at another file, connects to Sage, and runs each
' comma-separated option through RunSageProcess. It then restores the setting, disconnects, backs
' up the file, optionally emails and closes. Uploads need ConnectToSage first, and the flags set
' at load decide what SetButtonState and RunSageProcess allow.
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO
Imports System.Configuration
Imports System.Reflection
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Commercials
Imports Sage.Accounting.Exceptions
Imports InteractiveStudios.QlmLicenseLib

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads an install folder from the current user's registry key REG_PATH. If DEFAULT_ASSEMBLY
    ''' exists in that folder, it loads the assembly and invokes the static, parameterless
    ''' RESOLVER_METHOD on type ASSEMBLY_RESOLVER. Being Shared, it needs no form instance. If the
    ''' key or value is absent, or the value is not a string, sInstallPath stays empty and nothing
    ''' is loaded or logged. Any exception raised while loading or invoking is caught and logged,
    ''' for example GetType returning Nothing for an unknown type name.
    ''' </summary>
    Private Shared Sub FindCore200()
        Try
            Dim sInstallPath As String = String.Empty

            ' OpenSubKey opens the key read-only and returns Nothing when the key does not exist,
            ' hence the check below.
            Dim subKey As RegistryKey = Registry.CurrentUser.OpenSubKey(REG_PATH)
            If subKey IsNot Nothing Then
                Dim regKeyValue As Object = subKey.GetValue(REGKEY_VALUE)
                If regKeyValue IsNot Nothing Then
                    'The key was retrieved, determine whether a value is stored
                    sInstallPath = TryCast(regKeyValue, String)
                End If
                ' The key is closed as soon as the value is read, before any assembly loading that
                ' might throw.
                subKey.Close()
            End If

            'Load the assembly
            If Not String.IsNullOrEmpty(sInstallPath) Then
                Dim sPath As String = Path.Combine(sInstallPath, DEFAULT_ASSEMBLY)
                If File.Exists(sPath) Then
                    ' LoadFrom loads by path, so the file found under the registry folder is the
                    ' one used, not one from the application folder.
                    Dim asm As Assembly = Assembly.LoadFrom(sPath)
                    ' Invoke(Nothing, Nothing) only works for a Shared method with no parameters;
                    ' anything else throws and lands in the Catch below.
                    asm.GetType(ASSEMBLY_RESOLVER).GetMethod(RESOLVER_METHOD).Invoke(Nothing, Nothing)
                End If
            End If
        Catch ex As Exception
            ' The call is qualified with the class name because this method is Shared and has no
            ' instance to call through.
            Form1.WriteLog("Cannot resolve location of Sage assemblies. You must have the Sage client installed on this machine. If you do have the client working and E2S still doesn't work then please contact support for help.", "No", "", "", "", "")

        End Try
    End Sub

    ''' <summary>
    ''' The order of steps matters here. Exception handlers are hooked first. The licence is defined
    ''' before ValidateLicense runs. All feature flags are read before the mode branch, because both
    ''' modes test them. The Send_Emails_YN value is the default that command line parameter 4 may
    ''' later override.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = "E2S 200 " & SageVersion & " Connector v" & VersionNumber

        ' Registered before anything else in Load, so failures in the licence or batch code below
        ' still reach MyExceptionHandler or MyThreadHandler.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MyExceptionHandler
        AddHandler Application.ThreadException, AddressOf MyThreadHandler

        Dim Licencevalid As Boolean
        Dim ProdId As Integer

        ' A fresh licence object is created each load and kept in the shared license field, which
        ' later reads of DaysLeft and the feature bits depend on.
        license = New InteractiveStudios.QlmLicenseLib.QlmLicense()
        ' The GUID appSettings key must be present, since ToString is called on its value;
        ' surrounding spaces are trimmed off.
        license.DefineProduct(24, "ZenneTec", 1, 0, "ZenneTec", Trim((System.Configuration.ConfigurationManager.AppSettings("GUID").ToString)))
        ' The result is only tested later, inside each mode, so the feature flags below are read
        ' even when validation fails.
        Licencevalid = ValidateLicense()

        ' The comparison is exact and case-sensitive: "Yes" turns emails on, while "yes", "Y" or a
        ' missing key turn them off.
        If System.Configuration.ConfigurationManager.AppSettings("Send_Emails_YN") = "Yes" Then
            SendEmails = True
        Else
            SendEmails = False
        End If

        ' Must set up params on this form so that dropping files will work
        Me.AllowDrop = True
        ' The tab control needs its own AllowDrop, as well as the form's, for drops on the tabs to
        ' be accepted.
        TabControl1.AllowDrop = True

        ' Get all appsettings from app.config
        GetAppSettings()

        ProdId = 0
        ' Each call tests one bit value (1, 2, 4 … 128) under product index 0. For example, bit 4
        ' of product 0 sets IsMultiCompany.
        IsAll = license.IsFeatureEnabledEx(ProdId, 1)
        IsTrial = license.IsFeatureEnabledEx(ProdId, 2)
        IsMultiCompany = license.IsFeatureEnabledEx(ProdId, 4)
        IsCustomers = license.IsFeatureEnabledEx(ProdId, 8)
        ISSuppliers = license.IsFeatureEnabledEx(ProdId, 16)
        IsJournals = license.IsFeatureEnabledEx(ProdId, 32)
        IsProducts = license.IsFeatureEnabledEx(ProdId, 64)
        IsPurchaseInvoices = license.IsFeatureEnabledEx(ProdId, 128)

        ProdId = 1
        ' Product index 1 carries the next eight feature bits, including IsCommandParams (bit 2),
        ' which gates batch mode below.
        IsSalesInvoices = license.IsFeatureEnabledEx(ProdId, 1)
        IsCommandParams = license.IsFeatureEnabledEx(ProdId, 2)
        IsSalesOrders = license.IsFeatureEnabledEx(ProdId, 4)
        IsBOMs = license.IsFeatureEnabledEx(ProdId, 8)
        IsSalesOrderReturns = license.IsFeatureEnabledEx(ProdId, 16)
        IsStockTrans = license.IsFeatureEnabledEx(ProdId, 32)
        IsStockAdjs = license.IsFeatureEnabledEx(ProdId, 64)
        IsSalesReceipts = license.IsFeatureEnabledEx(ProdId, 128)

        ProdId = 2
        ' Product index 2 uses only its first four bits here.
        IsSalesCredits = license.IsFeatureEnabledEx(ProdId, 1)
        IsProductInvoices = license.IsFeatureEnabledEx(ProdId, 2)
        IsProductCredits = license.IsFeatureEnabledEx(ProdId, 4)
        IsPurchaseOrders = license.IsFeatureEnabledEx(ProdId, 8)

        ' The mode is chosen by argument count alone. Zero arguments means manual mode. Any other
        ' count enters the batch branch, which only proceeds when exactly five are given.
        If My.Application.CommandLineArgs.Count < 1 Then       ' Normal manual mode, show form with appropriate settings for the licence

            If Licencevalid = False Then        ' if no valid licence can be found, remove tab to prevent manual running (license file deleted so abort)
                ' RemoveAt(1) removes the second tab page by position, so this relies on the page
                ' order set up in the designer.
                TabControl1.Controls.RemoveAt(1)
                txtConfigInterCompanyJournals.Enabled = False
                WriteLog("License Failed", "Yes", "System", "INFO", "", "")
                txtMessage.Text = "License Failed"
                ' With the login button disabled no manual connection can be made, so no upload
                ' button is ever enabled; Exit Sub skips the start-up log entries.
                btnSageLogin.Enabled = False
                Exit Sub
            Else
                DaysLeft = license.DaysLeft
                If IsTrial = True Then
                    ' Only a trial licence sets LoadLimit here; for other licences it keeps
                    ' whatever value it already holds.
                    LoadLimit = 10
                End If

                If IsMultiCompany = True Then
                    txtMessage.Text = "License accepted - Multi Company" & " - " & DaysLeft & " days left till expiry"
                    WriteLog("Starting up - License accepted - Multi Company - " & DaysLeft & " days left till expiry", "No", "System", "INFO", "", "")
                Else
                    ' A single-company licence hides the same second tab page and text box as a
                    ' failed licence, but leaves the login button enabled.
                    TabControl1.Controls.RemoveAt(1)
                    txtConfigInterCompanyJournals.Enabled = False
                    txtMessage.Text = "License accepted - Single Company" & " - " & DaysLeft & " days left till expiry"
                    WriteLog("Starting up - License accepted - Single Company - " & DaysLeft & " days left till expiry", "No", "System", "INFO", "", "")
                End If
                WriteLog("Machine Name : " & System.Environment.MachineName.ToString, "No", "System", "INFO", "", "")
            End If

        Else       ' Command line - so don't show the form, just run the batch process.
            DaysLeft = license.DaysLeft

            ' Commandline: param1 = xls to use; param2 = options to run; param3 = delete xls on exit, param4 = send email (Yes/No/blank) (leave blank for system defaults), param5 = Company number
            Dim EmailCommandLine As String
            Dim EmailSettings As String
            Dim CompToUse As String
            Dim CompNo As Integer = 999

            ' Runs before any argument check, so it precedes every log entry written in batch
            ' mode, including the licence failure entries.
            StartNewLogFileCmdLine()
            ' Check number of params provided
            If My.Application.CommandLineArgs.Count = 5 Then

                '--------------
                ' check Param4
                '--------------

                EmailCommandLine = Trim(My.Application.CommandLineArgs(3).ToLower)
                ' Parameter 4 is trimmed and lower-cased before matching. "no" and "yes" set
                ' SendEmails, and a blank value keeps the Send_Emails_YN result. Any other text is
                ' taken as an address: it is stored in EmailAddressProvided, still lower-cased,
                ' and emails are turned on. EmailSettings is only logged further down, inside the
                ' licensed branch.
                Select Case EmailCommandLine

                    Case "no"
                        EmailSettings = "Automated processing - Parameter 4 (send email) = No"
                        SendEmails = False

                    Case "yes"
                        EmailSettings = "Automated processing - Parameter 4 (send email) = Yes"
                        SendEmails = True

                    Case ""
                        EmailSettings = "Automated processing - Parameter 4 (send email) is blank, system default used"

                    Case Else
                        EmailSettings = "Automated processing - Parameter 4 (send email) = " & EmailCommandLine & ""
                        SendEmails = True
                        EmailAddressProvided = EmailCommandLine


                End Select

                ' Parameter 4 has already been applied at this point, so the licence failure email
                ' obeys the command line choice.
                If Licencevalid = False Then        ' if no valid licence can be found, abort everything
                    WriteLog("License Failed", "Yes", "System", "ERROR", "", "")
                    WriteLog("-------------------------------------------------- Exit System ------------------------------------------------------", "No", "System", "INFO", "", "")

                    If SendEmails = True Then
                        ' EmailStr is passed whole, so the email carries whatever it has collected
                        ' by now, including the failure entries just written.
                        SendEmail(EmailStr.ToString)
                    End If

                    Me.Close()
                    Exit Sub
                End If

                ' Batch processing needs IsCommandParams, bit 2 of product index 1. Without it the
                ' run only logs, optionally emails and closes.
                If IsCommandParams = True Then

                    ' Starts True and is cleared by any parameter 1 or 5 error. Only then are Sage
                    ' connection and uploads skipped.
                    ProcessCmdLineProcess = True        ' gets set to false if there is an error later

                    WriteLog("Automated processing - 5 command line parameters provided", "No", "System", "INFO", "", "")

                    Dim DefaultLocation As String
                    Dim sCmdLineExcelFile As String
                    Dim sFoundOption As String
                    Dim CmdLineOptions As String


                    '--------------
                    ' Check Param1
                    '--------------
                    DefaultLocation = Trim(System.Configuration.ConfigurationManager.AppSettings("Excel_File_Path"))
                    ' Parameter 1 is trimmed; a blank value falls back to the Excel_File_Path
                    ' setting.
                    sCmdLineExcelFile = Trim(My.Application.CommandLineArgs(0))

                    If sCmdLineExcelFile = "" Then        ' If param 1 is blank, use system default (can be a folder or a xls filename)
                        WriteLog("Automated processing - Parameter 1 (xls to use) is blank, system default used", "No", "Datasource", "INFO", "", "")
                        sCmdLineExcelFile = DefaultLocation
                    Else        ' otherwise check that a valid xls file is specified in param 1
                        WriteLog("Automated processing - Parameter 1 (xls to use) = " & sCmdLineExcelFile & "", "No", "Datasource", "INFO", "", "")
                    End If

                    ' Check that a xls file has been provided (either default or process to check for this)
                    If Strings.Right(sCmdLineExcelFile, 4).ToLower = ".xls" Or Strings.Right(sCmdLineExcelFile, 5).ToLower = ".xlsx" Then

                        ' Check that the xls file exists
                        If Not System.IO.File.Exists(sCmdLineExcelFile) Then        ' error - can't find it
                            WriteLog("Error in command line parameter 1. " & sCmdLineExcelFile & " is not a valid Excel file", "Yes", "Datasource", "INFO", "", "")
                            ProcessCmdLineProcess = False
                        Else
                            ' Compare to the existing xls setting for the app
                            If sCmdLineExcelFile <> DefaultLocation Then

                                ' update Excel location to use values provided as Command line params
                                UpdateExcelLocation(sCmdLineExcelFile)

                            End If
                        End If

                    Else

                        WriteLog("Error in command line parameter 1. " & sCmdLineExcelFile & " is not a valid Excel file", "Yes", "Datasource", "INFO", "", "")
                        ProcessCmdLineProcess = False

                    End If

                    '--------------
                    ' Check Param2
                    '--------------
                    CmdLineOptions = My.Application.CommandLineArgs(1)

                    WriteLog("Automated processing - Parameter 2 (options to run) = " & CmdLineOptions & "", "No", "Options", "INFO", "", "")


                    '--------------
                    ' Check Param3
                    '--------------
                    If My.Application.CommandLineArgs(2).ToLower = "yes" Then        ' param 3 specified as yes
                        ExcelDeleteOnExit = True
                        WriteLog("Automated processing - Parameter 3 (delete xls on exit) = Yes", "No", "DeleteFile", "INFO", "", "")
                    ElseIf My.Application.CommandLineArgs(2).ToLower = "no" Then
                        ExcelDeleteOnExit = False
                        WriteLog("Automated processing - Parameter 3 (delete xls on exit) = No", "No", "DeleteFile", "INFO", "", "")
                    Else        ' param 3 is blank - use app.config's setting 
                        WriteLog("Automated processing - Parameter 3 (delete Excel file on exit) is blank, system default used", "No", "Delete File", "INFO", "", "")
                        Dim sDeleteXLS As String
                        sDeleteXLS = System.Configuration.ConfigurationManager.AppSettings("Delete_Excel_On_Exit")
                        ' The config default is honoured only when Delete_Excel_On_Exit is exactly
                        ' "Yes"; a missing, empty or differently cased value means the file is
                        ' kept.
                        If String.IsNullOrEmpty(sDeleteXLS) Or sDeleteXLS Is Nothing Then
                            ExcelDeleteOnExit = False
                        Else
                            If sDeleteXLS = "Yes" Then
                                ExcelDeleteOnExit = True
                            Else
                                ExcelDeleteOnExit = False
                            End If
                        End If
                    End If

                    ' display email settings
                    WriteLog(EmailSettings, "No", "Email", "INFO", "", "")


                    '--------------
                    ' Check Param5
                    '--------------
                    CompToUse = Trim(My.Application.CommandLineArgs(4).ToLower)
                    ' A blank parameter 5 leads to the reserved number 999, which ConnectToSage
                    ' replaces with the Company setting from app.config.
                    If CompToUse = "" Then
                        CompNo = 999        ' i.e. use the system default in app.config (company to use)
                        WriteLog("Automated processing - Parameter 5 (Company to connect to) is blank, system default used", "No", "Company", "INFO", "", "")
                    Else

                        WriteLog("Automated processing - Parameter 5 (Company to connect to) = " & CompToUse & "", "No", "Company", "INFO", "", "")
                        ' Int on a numeric string truncates toward negative infinity before CInt,
                        ' e.g. "2.9" gives 2 and "-2.5" gives -3. A value that is not a company
                        ' number is an error: the Excel location of parameter 1 is set back and
                        ' nothing is uploaded.
                        Try
                            CompNo = CInt(Int(CompToUse))
                        Catch ex As Exception
                            WriteLog("Error in command line parameter 5. " & CompToUse & " is not a valid company number", "Yes", "Company", "INFO", "", "")
                            ' ProcessCmdLineProcess still being True means parameter 1 passed, and
                            ' only a passing parameter 1 can have changed the Excel location. This
                            ' line therefore restores the setting only when it was actually
                            ' changed.
                            If ProcessCmdLineProcess = True And sCmdLineExcelFile <> DefaultLocation Then UpdateExcelLocation(DefaultLocation)
                            ProcessCmdLineProcess = False
                        End Try

                    End If


                    ' Sage is contacted only when parameters 1 and 5 both passed; otherwise the
                    ' run skips straight to the optional email and closes.
                    If ProcessCmdLineProcess = True Then

                        ' Connect to Sage. When that fails (logged there) no option runs, and
                        ' there is nothing to disconnect or back up.
                        Dim Connected As Boolean = ConnectToSage(CompNo)


                        WriteLog("------------------", "No", "System", "INFO", "", "")

                        ' Loop through all options in CmdLineOptions to get the options to run
                        Dim OptionsReturned() As String = CmdLineOptions.Split(","c)
                        If Connected Then
                            For Each Call_item As String In OptionsReturned

                                sFoundOption = Call_item

                                WriteLog("Option found... " & sFoundOption, "No", "System", "INFO", "", "")

                                ' Find which process to run
                                RunSageProcess(Trim(sFoundOption))

                                WriteLog("------------------", "No", "System", "INFO", "", "")

                            Next Call_item
                        End If


                        ' The setting is restored whether or not the connection succeeded, because
                        ' it was changed before connecting.
                        If sCmdLineExcelFile <> DefaultLocation Then

                            ' Backout user updated Excel location to use original values
                            UpdateExcelLocation(DefaultLocation)

                        End If

                        ' Disconnecting and backing up happen only after a successful connection.
                        ' The backup uses sCmdLineExcelFile, the file actually processed, not the
                        ' path just restored.
                        If Connected Then
                            DisconnectSage()

                            ' provide a pause to allow processing to finish before backing up file
                            Threading.Thread.Sleep(5000)

                            BackupExcelFile(sCmdLineExcelFile)
                        End If

                    End If

                    ' A single summary email is sent at the end of the batch, after the disconnect
                    ' and backup, so it covers the whole run.
                    If SendEmails = True Then
                        SendEmail(EmailStr.ToString)
                    End If

                    Me.Close()

                    Exit Sub

                Else        ' Their licence type doesn't allow command line parameter running mode at all (only controlled version)

                    WriteLog("Your licence does not allow command line parameter running mode", "No", "System", "INFO", "", "")

                    If SendEmails = True Then
                        SendEmail(EmailStr.ToString)
                    End If

                    Me.Close()
                    Exit Sub

                End If

            Else        ' incorrect parameters provided


                ' Any argument count other than zero or five ends here. The licence is not
                ' checked, and SendEmails keeps the Send_Emails_YN value because parameter 4 was
                ' never read.
                WriteLog("Incorrect number of command line parameters (" & My.Application.CommandLineArgs.Count.ToString & ") provided. Should be 5.", "No", "System", "INFO", "", "")

                If SendEmails = True Then
                    SendEmail(EmailStr.ToString)
                End If

                Me.Close()
                Exit Sub


            End If

        End If

    End Sub

#Region "Form events"

    ''' <summary>
    ''' Shown fires after Load has finished and the form is visible, which is why the log refresh
    ''' and the focus change are done here.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' Refresh log file text box
        RefreshLogFile()

        ' Set focus on the login button - this doesn't work if instructed in the form Load event
        btnSageLogin.Focus()

    End Sub

    ''' <summary>
    ''' Every close path writes a banner naming the close reason, between blank log lines, so the
    ''' log shows how each session ended.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        WriteLog("", "No", "System", "INFO", "", "")
        If e.CloseReason = CloseReason.UserClosing Then        ' app closed via user clicking the Exit button
            WriteLog("", "No", "System", "INFO", "", "")
            WriteLog("-------------------------------------------- Exit System -------------------------------------------------", "No", "System", "INFO", "", "")
        ElseIf e.CloseReason = CloseReason.TaskManagerClosing Then        ' app closed via task manager
            WriteLog("------------------------------ System closed via Task Manager ----------------------------------", "No", "System", "INFO", "", "")
        ElseIf e.CloseReason = CloseReason.WindowsShutDown Then        ' app closed via system wide shutdown
            WriteLog("---------------------------- System closed via Windows Shutdown --------------------------------", "No", "System", "INFO", "", "")
        Else        ' other reason the app closed in an abnormal way
            WriteLog("----------------------------------- UNEXPECTED SHUTDOWN ----------------------------------------", "No", "System", "INFO", "", "")
        End If
        WriteLog("", "No", "System", "INFO", "", "")

    End Sub

    ''' <summary>
    ''' Only TabPage1 reacts: selecting it reloads the log text so the entries written since the
    ''' last refresh appear; other tabs do nothing.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged

        Select Case TabControl1.SelectedTab Is TabPage1
            Case True        ' show log
                RefreshLogFile()
            Case False        ' other tab selected
        End Select

    End Sub

    ''' <summary>
    ''' Handles exceptions that no code caught on any thread of the application domain. The message,
    ''' source, stack trace and target method are joined with " *****" separators. MsgBox blocks
    ''' until it is dismissed, so the log entry is written only after someone clicks it.
    ''' </summary>
    Private Sub MyExceptionHandler(ByVal sender As System.Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex As Exception
        Dim errMsg As String
        ' ExceptionObject is typed as Object; assigning it to an Exception variable relies on
        ' implicit conversion.
        ex = e.ExceptionObject
        errMsg = ex.Message & " *****" & ex.Source & " *****" & ex.StackTrace & " *****" & ex.TargetSite.ToString
        MsgBox(errMsg)
        WriteLog(errMsg, "Yes", "System", "FAIL", "", "")
    End Sub

    ''' <summary>
    ''' Receives Windows Forms UI-thread exceptions; only the stack trace, not the message, is shown
    ''' and logged.
    ''' </summary>
    Private Sub MyThreadHandler(ByVal sender As System.Object, ByVal e As System.Threading.ThreadExceptionEventArgs)

        MsgBox(e.Exception.StackTrace)
        WriteLog(e.Exception.StackTrace, "Yes", "System", "INFO", "", "")

    End Sub

#End Region

#Region "General functions"


    ''' <summary>
    ''' Connects and picks a company, returning True on success and False after logging any failure.
    ''' CompNo 999 means "use the Company setting", so a setting of "3" gives Comp = 3. Any other
    ''' number is used as given. CompNo 998 connects without selecting a company or updating
    ''' buttons, and still returns True. The Comp and CompName fields are left for other code to
    ''' read.
    ''' </summary>
    Public Function ConnectToSage(ByVal CompNo As Integer) As Boolean
        Try

            txtMessage.Text = "Start connecting to Sage"
            WriteLog("Start connecting to Sage", "No", "System", "INFO", "", "")
            If CompNo = 999 Then
                ' The Company setting must exist and be numeric; a failure here is caught below
                ' like a connection error.
                Comp = CInt(Trim(System.Configuration.ConfigurationManager.AppSettings("Company").ToString))        ' Use config file settings
            Else
                Comp = CompNo
            End If
            oApplication.Connect()
            If CompNo <> 998 Then        ' for manual disconnection we don't set this type of feedback
                ' Selecting the active company must follow Connect, since the Companies collection
                ' is read from the open connection.
                oApplication.ActiveCompany = oApplication.Companies(Comp)
                CompName = oApplication.ActiveCompany.Name
                WriteLog("Connected to company: " & CompName & "", "No", "System", "INFO", "", "")
                txtMessage.Text = "You are connected to " & CompName & " and are ready to use the system"
                txtMessage.Refresh()
                ' Buttons are enabled only after a company is active, so in manual mode the upload
                ' buttons stay disabled until this point.
                SetButtonState()
            End If
            Return True

        Catch ex As SageAccountingException
            ' Errors are logged and False is returned, so the caller can tell that the connection
            ' failed. SetButtonState is skipped on failure, so IsAll is not promoted.
            txtMessage.Text = "Error connecting to Sage"
            WriteLog("Error in Function : ConnectToSage : " & ex.Message, "Yes", "System", "FAIL", "", "")
        Catch ex As Exception
            txtMessage.Text = "Error connecting to Sage"
            WriteLog("Error in Function : ConnectToSage : " & ex.Message, "Yes", "System", "FAIL", "", "")
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Disconnects but keeps the form open so the user can log in again.
    ''' </summary>
    Private Sub btnDisconnectAndStayIn_Click(sender As Object, e As EventArgs) Handles btnDisconnectAndStayIn.Click

        DisconnectAndResetButtons()

    End Sub

    ''' <summary>
    ''' Disables every upload button after the disconnect. This keeps uploads blocked until
    ''' ConnectToSage succeeds again and calls SetButtonState to re-enable the licensed ones.
    ''' </summary>
    Public Sub DisconnectAndResetButtons()

        DisconnectSage()

        ' Disable all upload buttons
        btnUploadCustomers.Enabled = False
        btnUploadJournals.Enabled = False
        btnUploadPOInvoices.Enabled = False
        btnUploadProducts.Enabled = False
        btnUploadSOInvoices.Enabled = False
        btnUploadServiceInvoices.Enabled = False
        btnUploadProductInvoices.Enabled = False
        btnUploadSuppliers.Enabled = False
        btnUploadStkAdjs.Enabled = False
        btnUploadStockTransfers.Enabled = False
        btnUploadPriceLists.Enabled = False
        btnUploadPurchaseOrders.Enabled = False
        btnUploadSalesOrders.Enabled = False
        btnUploadSalesOrderReturns.Enabled = False
        btnUploadBOMs.Enabled = False
        btnUploadSalesReceipts.Enabled = False
        btnUploadSalesPayments.Enabled = False
        btnUploadPurchaseReceipts.Enabled = False
        btnUploadPurchasePayments.Enabled = False
        btnUploadPurchaseCredits.Enabled = False
        btnUploadSalesCredits.Enabled = False
        btnUploadProjects.Enabled = False
        btnUploadSalesReceiptsOnAccount.Enabled = False
        btnUploadCreditNotes.Enabled = False
        btnUploadCreditNotes.Enabled = False

        txtMessage.Text = "Disconnected from Sage"
        txtMessage.Refresh()

    End Sub

    ''' <summary>
    ''' If none of the listed flags is True, IsAll is set to True for the rest of the session, which
    ''' also widens what RunSageProcess allows. This method only ever enables buttons. For example,
    ''' a licence with only IsCustomers set leaves IsAll False and enables just btnUploadCustomers.
    ''' The IsAll branch enables a fixed list, so buttons outside it, such as btnUploadProjects,
    ''' keep their current state.
    ''' </summary>
    Public Sub SetButtonState()        ' check whether user is licensed for the feature. If not, disable it, otherwise enable it. Flags obtained at form load time.

        ' If no individual feature is licensed (full/trial licence), treat the licence as covering all features via the hidden "IsAll" flag.
        If IsCustomers = False And ISSuppliers = False And IsProducts = False And IsPurchaseInvoices = False And IsSalesInvoices = False And IsProductInvoices = False And IsServiceInvoices = False And IsJournals = False And IsStockAdjs = False And IsPriceLists = False And IsPurchaseOrders = False And IsSalesOrders = False And IsBankReceipts = False And IsBankPayments = False And IsBOMs = False And IsSalesReceipts = False And IsSalesPayments = False And IsPurchaseReceipts = False And IsPurchasePayments = False And IsPurchaseCredits = False And IsSalesCredits = False And IsProjects = False And IsSalesReceiptsOnAccount = False And IsSalesOrderReturns = False And IsStockTrans = False And IsStockAdjs = False And IsProductCredits = False Then
            IsAll = True
        End If

        If IsAll = True Then        ' i.e. a full/trial licence

            btnUploadCustomers.Enabled = True
            btnUploadSuppliers.Enabled = True
            btnUploadJournals.Enabled = True
            btnUploadPOInvoices.Enabled = True
            btnUploadProducts.Enabled = True
            btnUploadStockTransfers.Enabled = True
            btnUploadStkAdjs.Enabled = True
            btnUploadSOInvoices.Enabled = True
            btnUploadProductInvoices.Enabled = True
            btnUploadCreditNotes.Enabled = True
            btnUploadPurchaseOrders.Enabled = True
            btnUploadSalesOrders.Enabled = True
            btnUploadSalesOrderReturns.Enabled = True
            btnUploadBOMs.Enabled = True
            btnUploadSalesReceipts.Enabled = True
            btnUploadSalesPayments.Enabled = True
            btnUploadPurchaseCredits.Enabled = True
            btnUploadSalesCredits.Enabled = True

        Else

            If IsCustomers = True Then
                btnUploadCustomers.Enabled = True
            End If
            If ISSuppliers = True Then
                btnUploadSuppliers.Enabled = True
            End If
            If IsProducts = True Then
                btnUploadProducts.Enabled = True
            End If
            If IsPurchaseInvoices = True Then
                btnUploadPOInvoices.Enabled = True
            End If
            If IsSalesInvoices = True Then
                btnUploadSOInvoices.Enabled = True
            End If
            If IsServiceInvoices = True Then
                btnUploadServiceInvoices.Enabled = True
            End If
            If IsProductInvoices = True Then
                btnUploadProductInvoices.Enabled = True
            End If
            If IsProductCredits = True Then
                btnUploadCreditNotes.Enabled = True
            End If
            If IsJournals = True Then
                btnUploadJournals.Enabled = True
            End If
            If IsStockAdjs = True Then
                btnUploadStkAdjs.Enabled = True
            End If
            If IsStockTrans = True Then
                btnUploadStockTransfers.Enabled = True
            End If
            If IsPriceLists = True Then
                btnUploadPriceLists.Enabled = True
            End If
            If IsPurchaseOrders = True Then
                btnUploadPurchaseOrders.Enabled = True
            End If
            If IsSalesOrders = True Then
                btnUploadSalesOrders.Enabled = True
            End If
            If IsSalesOrderReturns = True Then
                btnUploadSalesOrderReturns.Enabled = True
            End If
            If IsBOMs = True Then
                btnUploadBOMs.Enabled = True
            End If
            If IsSalesReceipts = True Then
                btnUploadSalesReceipts.Enabled = True
            End If
            If IsSalesPayments = True Then
                btnUploadSalesPayments.Enabled = True
            End If
            If IsPurchaseReceipts = True Then
                btnUploadPurchaseReceipts.Enabled = True
            End If
            If IsPurchasePayments = True Then
                btnUploadPurchasePayments.Enabled = True
            End If
            If IsPurchaseCredits = True Then
                btnUploadPurchaseCredits.Enabled = True
            End If
            If IsSalesCredits = True Then
                btnUploadSalesCredits.Enabled = True
            End If
            If IsProjects = True Then
                btnUploadProjects.Enabled = True
            End If
            If IsSalesReceiptsOnAccount = True Then
                btnUploadSalesReceiptsOnAccount.Enabled = True
            End If

        End If

        ' Focus moves to the exit button once the buttons are set.
        btnExit.Focus()

    End Sub

    ''' <summary>
    ''' Matches ProcessToRun without regard to case; the batch caller trims it first. For example,
    ''' "SalesInvoices" becomes "salesinvoices" and runs only if IsSalesInvoices or IsAll is set. In
    ''' batch mode IsAll may have been set by SetButtonState during ConnectToSage, so a licence with
    ''' no individual flags runs every option listed here.
    ''' </summary>
    Private Sub RunSageProcess(ByVal ProcessToRun As String)

        ' Run a process to import data into Sage

        Select Case ProcessToRun.ToLower

            Case "customers"
                If IsCustomers = True Or IsAll = True Then
                    UploadCustomersToSage()
                Else
                    WriteLog("System not licensed for Customer uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "suppliers"
                If ISSuppliers = True Or IsAll = True Then
                    UploadSuppliersToSage()
                Else
                    WriteLog("System not licensed for Supplier uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "journals"
                If IsJournals = True Or IsAll = True Then
                    UploadJournalsToSage()
                Else
                    WriteLog("System not licensed for Journal uploads", "Yes", "System", "FAIL", "", "")
                End If

            ' Inter-company journals are gated by the multi-company flag rather than a feature
            ' flag of their own.
            Case "interjournals"
                If IsMultiCompany = True Or IsAll = True Then
                    UploadInterJournalsToSage()
                Else
                    WriteLog("System not licensed for multi-company uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "purchaseinvoices"
                If IsPurchaseInvoices = True Or IsAll = True Then
                    UploadPOInvoicesToSage()
                Else
                    WriteLog("System not licensed for Purchase Invoice uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "purchasecredits"
                If IsPurchaseCredits = True Or IsAll = True Then
                    UploadPOCreditsToSage()
                Else
                    WriteLog("System not licensed for Purchase Credit uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "purchaseorders"
                If IsPurchaseOrders = True Or IsAll = True Then
                    UploadPOsToSage()
                Else
                    WriteLog("System not licensed for Purchase Order uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "products"
                If IsProducts = True Or IsAll = True Then
                    UploadProductsToSage()
                Else
                    WriteLog("System not licensed for Product uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "salesinvoices"
                If IsSalesInvoices = True Or IsAll = True Then
                    UploadSOInvoicesToSage()
                Else
                    WriteLog("System not licensed for Sales Invoice uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "salescredits"
                If IsSalesCredits = True Or IsAll = True Then
                    UploadSalesCreditsToSage()
                Else
                    WriteLog("System not licensed for Sales Credit uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "salesorders"
                If IsSalesOrders = True Or IsAll = True Then
                    UploadSalesOrdersToSage()
                Else
                    WriteLog("System not licensed for Sales Order uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "salesorderreturns"
                If IsSalesOrderReturns = True Or IsAll = True Then
                    UploadSalesOrderReturnsToSage()
                Else
                    WriteLog("System not licensed for Sales Order Return uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "boms"
                If IsBOMs = True Or IsAll = True Then
                    UploadBOMsToSage()
                Else
                    WriteLog("System not licensed for BOM uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "stktrans"
                If IsStockTrans = True Or IsAll = True Then
                    UploadStockTransToSage()
                Else
                    WriteLog("System not licensed for Stock Trans uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "stkadjs"
                If IsStockAdjs = True Or IsAll = True Then
                    UploadStockAdjsToSage()
                Else
                    WriteLog("System not licensed for Stock Adjs uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "productinvoices"
                If IsProductInvoices = True Or IsAll = True Then
                    UploadProductInvoicesToSage()
                Else
                    WriteLog("System not licensed for Product Invoice uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "productcredits"
                If IsProductCredits = True Or IsAll = True Then
                    UploadProductCreditsToSage()
                Else
                    WriteLog("System not licensed for Product Credit Note uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "salesreceipts"
                If IsSalesReceipts = True Or IsAll = True Then
                    UploadSalesReceiptsToSage()
                Else
                    WriteLog("System not licensed for Sales Receipt uploads", "Yes", "System", "FAIL", "", "")
                End If

            Case "salespayments"
                If IsSalesPayments = True Or IsAll = True Then
                    UploadSalesPaymentsToSage()
                Else
                    WriteLog("System not licensed for Sales Payment uploads", "Yes", "System", "FAIL", "", "")
                End If

            ' An unknown name is logged as a failure and the loop in the caller carries on with
            ' the next option.
            Case Else
                WriteLog("Invalid upload type """ & ProcessToRun & """ specified", "Yes", "System", "FAIL", "", "")

        End Select

    End Sub

    ''' <summary>
    ''' Disconnect comes before Dispose, so the session is closed while the object is still usable.
    ''' This is called by the batch run, the exit paths and DisconnectAndResetButtons.
    ''' </summary>
    Public Sub DisconnectSage()
        oApplication.Disconnect()
        oApplication.Dispose()
        WriteLog("Disconnected from Sage", "No", "System", "INFO", "", "")
    End Sub

    ''' <summary>
    ''' Disconnects, backs up the file currently named by Excel_File_Path, optionally emails the
    ''' collected log, then closes the form.
    ''' </summary>
    Private Sub btnDisconnectFromSage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DisconnectSage()
        BackupExcelFile(System.Configuration.ConfigurationManager.AppSettings("Excel_File_Path").ToString)
        If SendEmails = True Then
            SendEmail(EmailStr.ToString)
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Same sequence as the disconnect button. In manual mode Excel_File_Path is always the config
    ''' value, so that is the file backed up.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        DisconnectSage()
        BackupExcelFile(System.Configuration.ConfigurationManager.AppSettings("Excel_File_Path").ToString)
        If SendEmails = True Then
            SendEmail(EmailStr.ToString)
        End If
        Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Writes a new Excel_File_Path into the executable's config file, which must already contain
    ''' that key. Save(Modified) writes only changed settings. RefreshSection drops the cached
    ''' appSettings so the next ConfigurationManager read sees the new value. GetAppSettings then
    ''' reloads the form's copies, so uploads started after this call use the new file.
    ''' </summary>
    Private Sub UpdateExcelLocation(ByVal ExcelFile As String)

        Dim config As Configuration

        config = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
        config.AppSettings.Settings("Excel_File_Path").Value = ExcelFile
        config.Save(ConfigurationSaveMode.Modified)

        ConfigurationManager.RefreshSection("appSettings")
        My.Settings.Reload()

        GetAppSettings()

        WriteLog("Excel file location changed to " & ExcelFile, "No", "System", "INFO", "", "")

    End Sub
    ''' <summary>
    ''' Works like UpdateExcelLocation for Delete_Excel_On_Exit. The value is stored exactly as
    ''' given, and the batch default test treats only "Yes" as true.
    ''' </summary>
    Private Sub UpdateExcelDelete(ByVal YesOrNo As String)

        Dim config As Configuration

        config = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
        config.AppSettings.Settings("Delete_Excel_On_Exit").Value = YesOrNo
        config.Save(ConfigurationSaveMode.Modified)

        ConfigurationManager.RefreshSection("appSettings")
        My.Settings.Reload()

        GetAppSettings()

        WriteLog("Excel File Delete on Exit changed to " & YesOrNo, "No", "System", "INFO", "", "")

    End Sub
End Class
