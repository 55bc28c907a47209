Imports System.Xml
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Diagnostics.FileVersionInfo
Imports System.Configuration
Imports System.IO


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub BackupExcelFile(ExcelFileToBackup As String)

        Dim newFileName As String
        Dim bDeleteFileOnExit As Boolean = False
        'work out whether to delete file on exit - first from the internally set variable
        If ExcelDeleteOnExit = True Then
            bDeleteFileOnExit = True
        Else 'If not set lets look in the config file just in case
            Dim sDeleteExcel As String
            sDeleteExcel = ConfigurationManager.AppSettings.Item("Delete_Excel_On_Exit")
            If (String.IsNullOrEmpty(sDeleteExcel) Or sDeleteExcel Is Nothing) = False Then
                If sDeleteExcel = "Yes" Then
                    bDeleteFileOnExit = True
                End If
            End If
        End If

        'Trim the file path and extract the file name to a string
        Dim strFilePath = Trim(ExcelFileToBackup)
        Dim strFileName = Path.GetFileNameWithoutExtension(strFilePath)
        Dim strExt = Path.GetExtension(strFilePath)

        'Define default destination folder for safe copies
        Dim strDestinationFolder = Trim(ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path").ToString) & IO.Path.DirectorySeparatorChar & "Safe Copies"

        'Append date stamp before file extension
        newFileName = IO.Path.Combine(strDestinationFolder, strFileName) & "_" & Format(DateTime.Now, "yyyyMMddHHmmss") & strExt

        ' Check if the destination folder exists and create it if not
        If System.IO.Directory.Exists(strDestinationFolder) = False Then
            System.IO.Directory.CreateDirectory(strDestinationFolder)
        End If

        Try
            'Copy the Excel file to a safe copies folder
            System.IO.File.Copy(strFilePath, newFileName, True)
            'if required to do so remove the excel file from the original location.
            If bDeleteFileOnExit = True Then
                'Release the file handler so it can be deleted, before final deletion. For some reason doesn't release naturally.
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                'Delete the original file
                System.IO.File.Delete(strFilePath)
                WriteLog("Excel File " & strFilePath & " deleted", "No", "System", "INFO")
            End If
            WriteLog("Excel File Backed up to safe copies", "No", "System", "INFO")
        Catch exception As Exception
            WriteLog(exception.Message, "Yes", "System", "FAIL")
        End Try

    End Sub

    'Returns true if a valid license found, false if not.
    Private Function ValidateLicense() As Boolean
        Dim bIsLicenseValid As Boolean = False
        Try

            Dim nFeatureId As Integer
            Dim sFeatures As String
            Dim strLicenseKey = Trim(ConfigurationManager.AppSettings.Item("LicenseKey").ToString)
            license.ValidateLicense(strLicenseKey)

            Dim activeStatus As Integer = CType(license.GetStatus(), Integer)

            sFeatures = String.Empty
            For featureSetId As Integer = 0 To 3
                For i As Integer = 0 To 7
                    nFeatureId = 1 << i
                    If license.IsFeatureEnabledEx(featureSetId, nFeatureId) Then
                        sFeatures += String.Format(Environment.NewLine + "Feature Set: {0}, Feature: {1} is enabled", featureSetId, nFeatureId)
                    End If
                Next
            Next

            'Ok so a License Check done. so....
            ' Note license status is a combination of flags... try to use IsTrue etc fn's to test.

            If IsTrue(activeStatus, 8) Or
                IsTrue(activeStatus, 16) Or
                IsTrue(activeStatus, 32) Or
                IsTrue(activeStatus, 256) Or
                IsTrue(activeStatus, 128) Then
                bIsLicenseValid = False
            Else
                If IsTrue(activeStatus, 4) Then
                    If IsTrue(activeStatus, 64) Then
                        bIsLicenseValid = False
                    Else
                        bIsLicenseValid = True
                    End If
                Else
                    If IsTrue(activeStatus, 2) Then
                        bIsLicenseValid = True
                    Else
                        If IsTrue(activeStatus, 512) Then
                            bIsLicenseValid = True
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
        End Try

        Return bIsLicenseValid

    End Function

    Private Function IsTrue(ByVal nVal1 As Integer, ByVal nVal2 As Integer) As Boolean
        If ((nVal1 And nVal2) = nVal1) Or ((nVal1 And nVal2) = nVal2) Then
            IsTrue = True
        Else
            IsTrue = False
        End If
    End Function


    'Perform an Online Version Check
    Private Sub CheckForUpdates()

        Try
            Dim sCurrentVersion As String
            sCurrentVersion = VersionNumber
            Dim sFinalVerion As String

            My.Computer.Network.DownloadFile(
                    "http://www.vendorsite.example/LatestVersion.txt",
                    ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path") & "\LatestVersion.txt",
                    "", "", False, 1000, True)

            Dim verFile As String = ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path") & "\LatestVersion.txt"
            If File.Exists(verFile) Then
                Dim objReader As New System.IO.StreamReader(verFile)
                sFinalVerion = objReader.ReadLine()
                objReader.Close()
                objReader.Dispose()
            Else
                sFinalVerion = sCurrentVersion
            End If

            'If the current version and final versions are different then there is an opportunity to upgrade - set the form level boolean
            If Not Trim(sCurrentVersion) = Trim(sFinalVerion) Then
                UpdateAvailable = True
            Else
                UpdateAvailable = False
            End If

            'Send the LORNETRA key back to lornetra to enable us to see the most common ones and verify them.

            If My.Computer.Network.Ping("www.vendorsite.example") Then
                Dim strFilePath, JustFileName As String
                JustFileName = "LORNETRA_" & Trim(System.Environment.MachineName.ToString) & "_" & Format(DateTime.Now, "yyyyMMdd") & "_" & Format(DateTime.Now, "HHmmss") & ".txt"
                Dim strRemoteFilePath As String
                strRemoteFilePath = JustFileName
                strFilePath = Trim(ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path").ToString) & "\Backups\" & JustFileName
                Try
                    'First delete the file if it exists
                    If File.Exists(strFilePath) Then
                        File.Delete(strFilePath)
                    End If
                    Dim fs As FileStream = New FileStream(strFilePath, FileMode.Create, FileAccess.Write)
                    Dim sw As StreamWriter = New StreamWriter(fs) 'create a streamwriter
                    Try
                        sw.BaseStream.Seek(0, SeekOrigin.End)      'go to the end of the file to write
                        sw.WriteLine(ConfigurationManager.AppSettings("LicenseKey")) 'add the information
                        sw.Close()
                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try

                    My.Computer.Network.UploadFile(
                          strFilePath,
                                "ftp://ftp.vendorsite.example/public_html/_uploads/" & strRemoteFilePath,
                                "FTP_USER_PLACEHOLDER", "FTP_PASSWORD_PLACEHOLDER", False, 5000)
                    'if a file already exists in the backup location delete it.
                    If File.Exists(strFilePath) Then
                        File.Delete(strFilePath)
                    End If

                    'Log the action
                    WriteLog("License Check Upload Succesful", "No", "System", "INFO")
                Catch ex As Exception
                    WriteLog(ex.Message, "Yes", "System", "FAIL")
                End Try

            Else
                ' No point in loads the upload info
                WriteLog("License Check Upload not possible - no ping to www.vendorsite.example", "Yes", "System", "FAIL")
            End If

        Catch ex As Exception
            WriteLog("Version Check not possible", "Yes", "System", "FAIL")

        End Try
    End Sub

    'If Company tab is clicked then refresh the console data
    Private Sub TabPage3_Selected(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        If TabControl1.SelectedTab Is TabPage3 Then Call CompGridGetData()
    End Sub

    'If Settings tab is clicked then refresh the console data
    Private Sub TabPage5_Enter(sender As Object, e As EventArgs) Handles TabPage5.Enter
        Call GetAppSettings()

    End Sub

    'Email the License Request Form Up
    Private Sub btnRequestLicense_Click(sender As Object, e As EventArgs) Handles btnRequestLicense.Click
        'Declarations
        Dim MessageStr As String = "For the attention of support@vendorsite.example" & vbCrLf & vbCrLf
        MessageStr += "Please provide an LORNETRA200 (" & SageVersion & ") license based on the following information..." & vbCrLf & vbCrLf
        MessageStr += "------------------------------------------------------------" & vbCrLf & vbCrLf
        MessageStr += "Machine Name: " & txtLicenseMachineName.Text & vbCrLf
        MessageStr += "OS Version: " & txtLicenseOS.Text & vbCrLf
        MessageStr += "Company Name: " & txtLicenseCompName.Text & vbCrLf
        MessageStr += "No of Sage Companies: " & txtLicenseNoComps.Text & vbCrLf
        MessageStr += "Requestor Name: " & txtLicenseYourName.Text & vbCrLf
        MessageStr += "Requestor Email: " & txtLicenseEmail.Text & vbCrLf
        MessageStr += "Requestor Phone No: " & txtLicensePhone.Text & vbCrLf
        MessageStr += "------------------------------------------------------------" & vbCrLf
        txtLicenseRequestMessage.Text = MessageStr

        'Set the clipboard and log the request
        Clipboard.SetDataObject(MessageStr)
        WriteLog("License Info Requested", "No", "System", "INFO")
        WriteLog(MessageStr, "No", "System", "INFO")
        txtMessage.Text = "License Info Requested"
        MsgBox("Your email should be ready on screen as soon as you click OK on this message, but if there is a problem with this process the text should now be in your clipboard ready to be pasted into your mail client manually. Alternatively select all and copy from the window provided, then send to 'support@vendorsite.example'", MsgBoxStyle.Information)

        ' Create the email and populate with a mailto link
        MessageStr = MessageStr.Replace(Environment.NewLine, "%0A")
        System.Diagnostics.Process.Start("mailto:support@vendorsite.example?subject=License Request&body=" & MessageStr)

    End Sub

    'If Application Info pane is clicked then gather current environment info
    Private Sub TabPage6_Enter(sender As Object, e As EventArgs) Handles TabPage6.Enter
        txtLicenseMachineName.Text = System.Environment.MachineName.ToString
        txtLicenseOS.Text = System.Environment.OSVersion.ToString
        txtLicenseCompName.Focus()
    End Sub

    'Show the Company Selection List(  to select default company from within the app
    Private Sub CompGridGetData()
        Dim sDefComp As String
        sDefComp = Trim(ConfigurationManager.AppSettings.Item("Company"))

        Try
            'Declare a dataset
            Dim dsCompanyList As New DataSet()
            'Read the company xml file into it
            dsCompanyList.ReadXml(ConfigurationManager.AppSettings.Item("Company_File_Path"))
            'Reset the data grid view
            DataGridView1.Columns.Clear()
            'Attach the data set into the grid view
            DataGridView1.DataSource = dsCompanyList.Tables(0)
            DataGridView1.Parent.Refresh()
            DataGridView1.Columns(0).Width = 125
            DataGridView1.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            DataGridView1.Refresh()
            'Find the default value and select that cell
            For Each dgvRow As DataGridViewRow In DataGridView1.Rows
                If Trim(dgvRow.Cells("path").Value) = sDefComp Then
                    DataGridView1.CurrentCell = DataGridView1.Rows(dgvRow.Index).Cells(0)
                    DataGridView1.Rows(dgvRow.Index).Selected = True
                End If

            Next

        Catch ex As Exception
            WriteLog("Error filling datagrid", "Yes", "System", "INFO")

        End Try
    End Sub

    'Get Company Details by Struc
    Public Function GetCompanyDetailsByName(Name As String) As CompStructure
        Dim sTempPath, sTempNom, sTempCC, sTempDept, sTempName As String
        sTempName = ""
        sTempPath = 0
        sTempNom = ""
        sTempCC = ""
        sTempDept = ""

        Dim xmlCoRead As New XmlTextReader(ConfigurationManager.AppSettings.Item("Company_File_Path"))
        xmlCoRead.XmlResolver = Nothing
        Do While (xmlCoRead.Read())
            If xmlCoRead.Name = "name" Then
                sTempName = Trim(xmlCoRead.ReadString())
            End If
            If xmlCoRead.Name = "path" Then
                sTempPath = Trim(xmlCoRead.ReadString())
            End If
            If xmlCoRead.Name = "nominal" Then
                sTempNom = Trim(xmlCoRead.ReadString())
            End If
            If xmlCoRead.Name = "cc" Then
                sTempCC = Trim(xmlCoRead.ReadString())
            End If
            If xmlCoRead.Name = "dept" Then
                sTempDept = Trim(xmlCoRead.ReadString())
            End If

            'When we get to the end of a child (note flipped logic)
            If xmlCoRead.Name = "company" And xmlCoRead.NodeType.ToString = "EndElement" Then
                If Trim(sTempName) = Trim(Name) Then
                    GetCompanyDetailsByName.sPath = sTempPath
                    GetCompanyDetailsByName.sNominal = sTempNom
                    GetCompanyDetailsByName.sCC = sTempCC
                    GetCompanyDetailsByName.sDept = sTempDept
                End If

            End If

        Loop
        xmlCoRead.Close()
    End Function

    'Select the default company within the app from the company selection list
    Private Sub btnSelectComp_Click(sender As Object, e As EventArgs) Handles btnSelectComp.Click
        'Declarations
        Dim oCurrentProperty As System.Configuration.Configuration
        Dim SelectedComp As String
        'Get the nominals information and store in variables.
        If DataGridView1.SelectedRows Is Nothing OrElse DataGridView1.CurrentRow Is Nothing Then
            txtMessage.Text = "No row selected"
            SelectedComp = ""
        Else
            SelectedComp = DataGridView1.CurrentRow.Cells(1).Value.ToString
        End If

        'write the values back into the application config file.
        If SelectedComp = "" Then
            WriteLog("Default Sage Company Information Not Updated - No Value", "Yes", "System", "FAIL")
            txtMessage.Text = "Default Sage Company Information Not Updated - No Value"
            Exit Sub
        Else
            oCurrentProperty = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Windows.Forms.Application.ExecutablePath)
            oCurrentProperty.AppSettings.Settings.Item("Company").Value = SelectedComp
            oCurrentProperty.Save(ConfigurationSaveMode.Modified)
            ConfigurationManager.RefreshSection("appSettings")
            My.Settings.Reload()
            Call GetAppSettings()
            WriteLog("Default Sage Company Information Updated", "No", "System", "INFO")
            txtMessage.Text = "Default Sage Company Information Updated"

        End If

    End Sub

    'Get Application config settings from the file and place in Configuration tab
    Private Sub GetAppSettings()
        Try
            Call CheckAllNewKeysExistInConfig()
            txtConfigSageInstallFolder.Text = ConfigurationManager.AppSettings("Company")
            txtConfigLogInfo.Text = ConfigurationManager.AppSettings("LogInfo")
            txtConfigGUID.Text = ConfigurationManager.AppSettings("GUID")
            txtConfigLicenseKey.Text = ConfigurationManager.AppSettings("LicenseKey")
            txtConfigConnectorInstallationFolderPath.Text = ConfigurationManager.AppSettings("Connector_Installation_Folder_Path")
            txtConfigExcelFilePath.Text = ConfigurationManager.AppSettings("Excel_File_Path")
            txtConfigCompanyFilePath.Text = ConfigurationManager.AppSettings("Company_File_Path")
            txtConfigInterCompanyJournals.Text = ConfigurationManager.AppSettings("Inter_Company_Journals")
            If ConfigurationManager.AppSettings("Delete_Excel_On_Exit") = "Yes" Then
                chkDeleteExcelOnExit.Checked = True
            Else
                chkDeleteExcelOnExit.Checked = False
            End If
            If ConfigurationManager.AppSettings("Send_Emails_YN") = "Yes" Then
                chkSendEmails.Checked = True
            Else
                chkSendEmails.Checked = False
            End If

            txtConfigSMTPHost.Text = ConfigurationManager.AppSettings("SMTP_Host")
            txtConfigSMTPPort.Text = ConfigurationManager.AppSettings("SMTP_Port")
            txtConfigSMTPFromAddress.Text = ConfigurationManager.AppSettings("SMTP_From_Address")
            txtConfigSMTPToAddress.Text = ConfigurationManager.AppSettings("SMTP_To_Address")
            Try
                txtConfigSMTPPassword.Text = ConfigurationManager.AppSettings("SMTP_Password")
            Catch ex As Exception
                WriteLog("Error: Config key SMTP_Password is missing or not found. Ignored. Restoring from an old saved config file may solve this problem.", "Yes", "System", "FAIL")
            End Try


            Try
                If ConfigurationManager.AppSettings("SMTP_Use_SSL") = "Yes" Then
                    chkConfigSMTPUseSSL.Checked = True
                Else
                    chkConfigSMTPUseSSL.Checked = False
                End If
            Catch ex As Exception
                WriteLog("Error: Config key SMTP_Use_SSL is missing or not found. Defaulting to 'No'. Restoring from an old saved config file may solve this problem.", "Yes", "System", "FAIL")
                chkConfigSMTPUseSSL.Checked = False
            End Try

        Catch ex As Exception
            WriteLog("Error getting app settings from config file. Contact support for help", "Yes", "System", "FAIL")


        End Try
    End Sub

    'Generic function to add newly introduced keys to the config file which may be missing from a previous version
    Private Sub CheckAllNewKeysExistInConfig()

        'Remember to update this when any further new keys are added to the config.
        Dim bKeysAdded As Boolean = False
        Dim oCurrentProperty As System.Configuration.Configuration

        Try
            oCurrentProperty = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Windows.Forms.Application.ExecutablePath)

            'Check if SMTP_Password exists in the config, if not add it
            If (ConfigurationManager.AppSettings("SMTP_Password") Is Nothing) Then
                'Add in the new key value
                oCurrentProperty.AppSettings.Settings.Add("SMTP_Password", "password")
                WriteLog("Key 'SMTP_Password' added to Configuration settings", "No", "System", "INFO")
                bKeysAdded = True
            End If

            'Check if SMTP_Use_SSL exists in the config, if not add it
            If (ConfigurationManager.AppSettings("SMTP_Use_SSL") Is Nothing) Then
                'Add in the new key value
                oCurrentProperty.AppSettings.Settings.Add("SMTP_Use_SSL", "No")
                WriteLog("Key 'SMTP_Use_SSL' added to Configuration settings", "No", "System", "INFO")
                bKeysAdded = True
            End If

            If bKeysAdded = True Then
                oCurrentProperty.Save(ConfigurationSaveMode.Modified)
                ConfigurationManager.RefreshSection("appSettings")
                WriteLog("Configuration Settings updated and missing keys added", "No", "System", "INFO")
                txtMessage.Text = "Configuration Settings Updated and missing keys added"
            End If

        Catch ex As Exception
            WriteLog("Error checking and adding missing Configuration Settings", "Yes", "System", "FAIL")
        End Try
    End Sub


    'Write values from the Configuration tab into the config file and save it.
    Private Sub btnSaveConfig_Click(sender As Object, e As EventArgs) Handles btnSaveConfig.Click
        Dim oCurrentProperty As System.Configuration.Configuration

        Try
            'before we try and save check all keys exist in the Config file.
            Call CheckAllNewKeysExistInConfig()

            oCurrentProperty = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Windows.Forms.Application.ExecutablePath)
            'write the values into config.
            oCurrentProperty.AppSettings.Settings.Item("LogInfo").Value = txtConfigLogInfo.Text
            oCurrentProperty.AppSettings.Settings.Item("Company").Value = txtConfigSageInstallFolder.Text
            oCurrentProperty.AppSettings.Settings.Item("GUID").Value = txtConfigGUID.Text
            oCurrentProperty.AppSettings.Settings.Item("LicenseKey").Value = txtConfigLicenseKey.Text
            oCurrentProperty.AppSettings.Settings.Item("Connector_Installation_Folder_Path").Value = txtConfigConnectorInstallationFolderPath.Text
            oCurrentProperty.AppSettings.Settings.Item("Excel_File_Path").Value = txtConfigExcelFilePath.Text
            oCurrentProperty.AppSettings.Settings.Item("Company_File_Path").Value = txtConfigCompanyFilePath.Text
            oCurrentProperty.AppSettings.Settings.Item("Inter_Company_Journals").Value = txtConfigInterCompanyJournals.Text
            If chkDeleteExcelOnExit.Checked = True Then
                oCurrentProperty.AppSettings.Settings.Item("Delete_Excel_On_Exit").Value = "Yes"
            Else
                oCurrentProperty.AppSettings.Settings.Item("Delete_Excel_On_Exit").Value = "No"
            End If
            If chkSendEmails.Checked = True Then
                oCurrentProperty.AppSettings.Settings.Item("Send_Emails_YN").Value = "Yes"
            Else
                oCurrentProperty.AppSettings.Settings.Item("Send_Emails_YN").Value = "No"
            End If

            oCurrentProperty.AppSettings.Settings.Item("SMTP_Host").Value = txtConfigSMTPHost.Text
            oCurrentProperty.AppSettings.Settings.Item("SMTP_Port").Value = txtConfigSMTPPort.Text
            oCurrentProperty.AppSettings.Settings.Item("SMTP_From_Address").Value = txtConfigSMTPFromAddress.Text
            oCurrentProperty.AppSettings.Settings.Item("SMTP_To_Address").Value = txtConfigSMTPToAddress.Text
            oCurrentProperty.AppSettings.Settings.Item("SMTP_Password").Value = txtConfigSMTPPassword.Text

            If chkConfigSMTPUseSSL.Checked = True Then
                oCurrentProperty.AppSettings.Settings.Item("SMTP_Use_SSL").Value = "Yes"
            Else
                oCurrentProperty.AppSettings.Settings.Item("SMTP_Use_SSL").Value = "No"
            End If

            oCurrentProperty.Save(ConfigurationSaveMode.Modified)
            ConfigurationManager.RefreshSection("appSettings")
            My.Settings.Reload()
            Call GetAppSettings()
            WriteLog("App Settings Updated", "No", "System", "INFO")
            txtMessage.Text = "Configuration Settings Updated"

        Catch ex As Exception
            WriteLog("Error: Config file could not be saved. Possible file corruption/missing keys. Please contact support", "Yes", "System", "FAIL")

        End Try

        TabControl1.SelectedTab = TabPage1
    End Sub

    'Pull the nominal information from within Sage on the default nominal company and save it into the xml files
    Private Sub btnReadSageCompanies_Click(sender As Object, e As EventArgs) Handles btnReadSageCompanies.Click
        Dim Result As Integer = MsgBox("Pressing this button will overwrite all company information and reset the default nominal account information. Are you sure you wish to proceed?" & Chr(13) & Chr(10) & "Please note that this process depends on some system default locations/settings and if your system is set up differently this may not work. If so please set the company defaults manually.",
           MsgBoxStyle.YesNoCancel, "Overwrite Company Information?")
        If Result = vbYes Then
            'carry out the action
            Call CompSetSageCompDefaults()
        End If

    End Sub

    'Read the Sage companies and populate an XML file
    Private Sub CompSetSageCompDefaults()

        Dim sCoName As String
        Dim sCoPath As String
        Dim nCoNo As Integer
        Dim nTempCo As Integer
        nTempCo = 0
        Dim dsConfig As New DataSet()
        Dim dtConfigTable As New DataTable
        Dim drConfConRow As DataRow
        Dim oCo As Sage.Accounting.Company
        Try
            txtMessage.Text = "Reading companies from Sage system started"
            WriteLog("Reading companies from Sage system", "No", "System", "INFO")

            Call ConnectToSage(998)
            'Set up table structure
            dtConfigTable.Columns.Add("name", Type.GetType("System.String"))
            dtConfigTable.Columns.Add("path", Type.GetType("System.String"))
            dtConfigTable.Columns.Add("description", Type.GetType("System.String"))
            dtConfigTable.Columns.Add("nominal", Type.GetType("System.String"))
            dtConfigTable.Columns.Add("cc", Type.GetType("System.String"))
            dtConfigTable.Columns.Add("dept", Type.GetType("System.String"))

            For Each oCo In oApplication.Companies
                'Get the company name and number
                nCoNo = nTempCo
                sCoName = Trim(oCo.Name)
                sCoPath = Trim(nCoNo)
                'Set the default nominal values
                drConfConRow = dtConfigTable.NewRow()
                drConfConRow("name") = sCoName
                drConfConRow("path") = sCoPath
                drConfConRow("description") = sCoName
                drConfConRow("nominal") = "9998"
                drConfConRow("cc") = " "
                drConfConRow("dept") = " "

                dtConfigTable.Rows.Add(drConfConRow)

                nTempCo = nTempCo + 1
            Next

            dsConfig.Tables.Add(dtConfigTable)
            dsConfig.Tables(0).TableName = "company"
            dsConfig.WriteXml(ConfigurationManager.AppSettings.Item("Company_File_Path"))
            'Clean up
            dsConfig = Nothing
            dtConfigTable = Nothing
            Call CompGridGetData()

            Call DisconnectSage()

            WriteLog("Sage company data updated", "No", "System", "INFO")

            txtMessage.Text = "Sage company data updated"

        Catch ex As Exception
            Call DisconnectSage()
            WriteLog("Error getting Sage company data. Ensure correct username/password specified in Configuration", "Yes", "System", "FAIL")

            txtMessage.Text = "Error getting Sage company data. Ensure correct username/password specified in Configuration"

        End Try

    End Sub

    Private Sub GetCompanyNoFromCompanyName()

    End Sub

    'Peform an update of the Company info from the companies console.
    Private Sub btnCompUpdate_Click(sender As Object, e As EventArgs) Handles btnCompUpdate.Click
        'Declare a dataset
        Dim dtCompFile As DataTable
        dtCompFile = DataGridView1.DataSource
        'Nothing to write when the grid could not read the company file
        If dtCompFile Is Nothing Then Exit Sub
        dtCompFile.WriteXml(ConfigurationManager.AppSettings.Item("Company_File_Path"))
        'Reset the data grid view
        Call CompGridGetData()

        WriteLog("Company data file updated", "No", "System", "INFO")

        txtMessage.Text = "Company data file updated"

        dtCompFile.Clear()
    End Sub

    'General function to write a log to file
    Public Sub WriteLog(ByVal strData As String, Optional ByVal ErrorLog As String = "No", Optional ByVal LoadType As String = "", _
                        Optional ByVal SuccessOrFail As String = "", Optional ByVal SourceID As String = "", _
                        Optional ByVal SageID As String = "")
        Dim LogInfo As String = ConfigurationManager.AppSettings("LogInfo")
        Dim StrPath As String
        If LogInfo = "Error" Then
            If ErrorLog = "Yes" Then
                'write a error to file
                StrPath = ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path")
                WriteData(strData, LoadType, SuccessOrFail, SourceID, SageID, StrPath, IO.Path.Combine(StrPath, "LogFile.txt"), True)
            End If
        End If
        If LogInfo = "True" Or LogInfo = "Yes" Then
            'write everything to file
            StrPath = ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path")
            WriteData(strData, LoadType, SuccessOrFail, SourceID, SageID, StrPath, IO.Path.Combine(StrPath, "LogFile.txt"), True)
        End If

        'If emails are enabled write the email information to the email queue
        If SendEmails = True Then
            EmailStr.AppendLine(strData).AppendLine()
        End If

        Call RefreshLogFile()

    End Sub

    'When called writes the information into the log file.
    Public Sub WriteData(ByVal strData As String, ByVal LoadType As String, ByVal SuccessOrFail As String, ByVal SourceID As String, ByVal SageID As String, _
                         ByVal dir As String, ByVal path As String, ByVal append As Boolean)
        Try
            If (Not IO.Directory.Exists(dir)) Then
                IO.Directory.CreateDirectory(dir)
            End If

            Using sw As IO.StreamWriter = New IO.StreamWriter(path, append)
                sw.WriteLine(Now() + " | " + LoadType + " | " + SuccessOrFail + " | " + SourceID + " | " + SageID + " | " + strData)
            End Using

        Catch ex As Exception
        End Try

    End Sub

    'Display the log file in the GUI
    Private Sub btnLoadLogFile_Click(sender As Object, e As EventArgs)
        RefreshLogFile()
    End Sub

    'Carry out the log file move to old logs and refresh
    Private Sub btnStartNewLogFile_Click(sender As Object, e As EventArgs) Handles btnStartNewLogFile.Click
        StartNewLogFile()
    End Sub

    'Procedure to start a new logfile when run via the command line
    Private Sub StartNewLogFileCmdLine()

        'Declarations
        Dim logFile, newLogFileName, logFileDirPath As String
        logFileDirPath = ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path")

        If Not IO.Directory.Exists(IO.Path.Combine(logFileDirPath, "Old Logs")) Then
            'Create a copy directory if it does not exist
            System.IO.Directory.CreateDirectory(IO.Path.Combine(logFileDirPath, "Old Logs"))

            'move all the old log files to the old logs directory just in case they were created in error accidently.
            Dim logDir As New IO.DirectoryInfo(logFileDirPath)
            Dim logfileInfoArr() As IO.FileInfo = logDir.GetFiles("LogFile_*.txt", IO.SearchOption.TopDirectoryOnly)

            For Each logFileInfo As IO.FileInfo In logfileInfoArr
                logFile = IO.Path.Combine(logFileDirPath, logFileInfo.Name)
                newLogFileName = IO.Path.Combine(logFileDirPath, "Old Logs", logFileInfo.Name)
                My.Computer.FileSystem.MoveFile(logFile, newLogFileName)
            Next
        End If
        'Move the current log file into the Old Logs folder, stamped to the millisecond as a run may start within the same second
        logFile = IO.Path.Combine(ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path"), "LogFile.txt")
        newLogFileName = IO.Path.Combine(ConfigurationManager.AppSettings.Item("Connector_Installation_Folder_Path"), "Old Logs", "LogFile_" & Format(DateTime.Now, "yyyyMMddHHmmssfff") & ".txt")
        If IO.File.Exists(logFile) Then My.Computer.FileSystem.MoveFile(logFile, newLogFileName)

        WriteLog("New log file created automatically for Command Line Execution", "No", "System", "INFO")
        WriteLog("LORNETRA Starting up. Version no :  " & VersionNumber, "No", "System", "INFO")
        WriteLog("License - " & DaysLeft.ToString & " days left till expiry", "No", "System", "INFO")
        WriteLog("Machine Name : " & System.Environment.MachineName, "No", "System", "INFO")
        RefreshLogFile()

    End Sub

End Class
