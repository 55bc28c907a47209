' Handles the form's buttons, file pickers and drag-and-drop, and sends a notification email. Each
' upload button first writes a status line to txtMessage and repaints before calling its upload
' routine. Settings are read from appSettings through ConfigurationManager. Dropping an Excel file
' writes Excel_File_Path back to the executable's config file and reloads it, so later reads of
' that key see the new path. Failures are reported to the user through txtMessage and recorded
' with WriteLog.
Imports System.Configuration

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the SMTP client and message from appSettings, then sends. Any exception from parsing
    ''' the port, building an address or sending is caught, so callers never see a failure; they
    ''' only get the status text and a log entry.
    ''' </summary>
    Private Sub SendEmail(BodyText As String)
        Dim SmtpServer As New Net.Mail.SmtpClient
        Dim Mail As New Net.Mail.MailMessage
        Try
            ' Only the exact value "Yes" enables SSL and credentials. Any other value, or a
            ' missing key, takes the Else branch, which sets host and port but no login. The From
            ' address is also used as the login user name.
            If ConfigurationManager.AppSettings("SMTP_Use_SSL") = "Yes" Then
                SmtpServer.Credentials = New Net.NetworkCredential(ConfigurationManager.AppSettings("SMTP_From_Address"),
            ConfigurationManager.AppSettings("SMTP_Password"))
                ' CInt throws on a non-numeric port such as "abc", and the Catch below reports it.
                SmtpServer.Port = CInt(ConfigurationManager.AppSettings("SMTP_Port"))
                SmtpServer.Host = ConfigurationManager.AppSettings("SMTP_Host")
                SmtpServer.EnableSsl = True
            Else
                SmtpServer.Port = CInt(ConfigurationManager.AppSettings("SMTP_Port"))
                SmtpServer.Host = ConfigurationManager.AppSettings("SMTP_Host")
            End If
            ' The MailAddress constructor throws on a missing or malformed From address, which
            ' ends in the Catch branch.
            Mail.From = New Net.Mail.MailAddress(ConfigurationManager.AppSettings("SMTP_From_Address"))
            ' MailAddressCollection.Add accepts a comma-separated list, so several recipients can
            ' be set in the one setting. An address given as command-line parameter 4 replaces it.
            Mail.To.Add(If(String.IsNullOrEmpty(EmailAddressProvided), ConfigurationManager.AppSettings("SMTP_To_Address"), EmailAddressProvided))
            Mail.Subject = "EMail from E2S"
            Mail.Body = BodyText
            ' Send is synchronous, so the form stays unresponsive until the server answers or the
            ' client times out.
            SmtpServer.Send(Mail)
            txtMessage.Text = "Email sent"
            WriteLog("Email sent", "No", "System", "INFO", "", "")
        Catch ex As Exception
            txtMessage.Text = "Error sending email - check log for details"
            ' ex.ToString records the exception type, message and stack trace. The success entry
            ' above passes "No" where this one passes "Yes".
            WriteLog(ex.ToString, "Yes", "System", "ERROR", "", "")
        Finally
            ' Runs whether the send worked or failed, so the message and the client are disposed
            ' on every path.
            Mail.Dispose()
            SmtpServer.Dispose()
        End Try
    End Sub

    Private Sub btnSelectInstallPath_Click(sender As Object, e As EventArgs) Handles btnSelectInstallPath.Click
        Dim fb As New FolderBrowserDialog
        fb.RootFolder = Environment.SpecialFolder.Desktop
        ' The dialog opens at this fixed folder. The chosen path goes only into the text box and
        ' is not saved to config here.
        fb.SelectedPath = "C:\DaldaDexConnector"
        fb.Description = "Select the source directory"
        If fb.ShowDialog() = DialogResult.OK Then
            txtConfigConnectorInstallationFolderPath.Text = fb.SelectedPath
        End If
        fb = Nothing
    End Sub

    Private Sub btnSelectExcelFile_Click(sender As Object, e As EventArgs) Handles btnSelectExcelFile.Click
        OpenFileDialog1.Title = "Please Select an XLS File for Importing"
        ' Starts browsing in the connector installation folder taken from appSettings.
        OpenFileDialog1.InitialDirectory = ConfigurationManager.AppSettings("Connector_Installation_Folder_Path")
        OpenFileDialog1.Filter = "Excel Worksheets|*.xls;*.xlsx"
        ' Clears any earlier name, so the dialog does not prefill the last file picked.
        OpenFileDialog1.FileName = ""
        ' The ShowDialog result is ignored. The path is copied in the FileOk handler, which runs
        ' only when the user confirms, so Cancel leaves txtConfigExcelFilePath unchanged.
        OpenFileDialog1.ShowDialog()
    End Sub

    Private Sub OpenFileDialog1_FileOk(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        txtConfigExcelFilePath.Text = OpenFileDialog1.FileName
    End Sub

    ''' <summary>
    ''' Handles every dropped path in turn. Folders fail File.Exists and are skipped silently. If
    ''' several Excel files are dropped, each one is saved in turn, so the last one wins, and each
    ''' shows its own message box.
    ''' </summary>
    Private Sub Form1_DragDrop(sender As Object, e As DragEventArgs) Handles MyBase.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim FilePaths As String() =
          e.Data.GetData(DataFormats.FileDrop)
            For Each FilePath As String In FilePaths
                If System.IO.File.Exists(FilePath) Then
                    ' The comparison is case-sensitive, so "Book.XLSX" gets the "Not a valid Excel
                    ' file" message while "Book.xlsx" is accepted.
                    If System.IO.Path.GetExtension(FilePath) = ".xls" Or System.IO.Path.GetExtension(FilePath) = ".xlsx" Then
                        MsgBox("Excel file location changed to " + System.IO.Path.GetFullPath(FilePath), MsgBoxStyle.Information)
                        Dim oConfig As System.Configuration.Configuration = ConfigurationManager.OpenExeConfiguration(Application.ExecutablePath)
                        ' Stores the path exactly as dropped, while the message box and the log
                        ' show GetFullPath of it.
                        oConfig.AppSettings.Settings("Excel_File_Path").Value = FilePath
                        ' Modified mode writes only changed settings back to the exe's .config
                        ' file.
                        oConfig.Save(ConfigurationSaveMode.Modified)
                        ' ConfigurationManager caches appSettings. Without this refresh, later
                        ' AppSettings reads, such as the one in btnOpenExcelFile_Click, would
                        ' still return the old path.
                        ConfigurationManager.RefreshSection("appSettings")
                        My.Settings.Reload()
                        GetAppSettings()
                        WriteLog("Excel file Setting Updated to " + System.IO.Path.GetFullPath(FilePath), "No", "System", "INFO", "", "")
                    Else
                        MsgBox("Not a valid Excel file.", MsgBoxStyle.Exclamation)
                    End If
                End If
            Next FilePath
        End If
    End Sub

    Private Sub Form1_DragEnter(sender As Object, e As DragEventArgs) Handles MyBase.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' A drag must get a non-None effect for DragDrop to fire. Any file drop is accepted
            ' here, and DragDrop does the Excel filtering.
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub btnUploadSalesReceipts_Click(sender As Object, e As EventArgs)
        txtMessage.Text = "Starting Upload Sales Receipts (Bank) To Sage"
        ' Forces an immediate repaint, so the status text is visible before the upload call starts
        ' rather than only after it returns. The other upload handlers follow the same pattern.
        Me.Refresh()
        UploadSalesReceiptsToSage()
    End Sub

    Private Sub btnSageLogin_Click(sender As Object, e As EventArgs) Handles btnSageLogin.Click
        ConnectToSage(999)
    End Sub

    Private Sub btnUploadCustomers_Click(sender As Object, e As EventArgs) Handles btnUploadCustomers.Click
        txtMessage.Text = "Starting Upload Customers To Sage"
        Me.Refresh()
        UploadCustomersToSage()
    End Sub

    Private Sub btnUploadSuppliers_Click(sender As Object, e As EventArgs) Handles btnUploadSuppliers.Click
        txtMessage.Text = "Starting Upload Suppliers To Sage"
        Me.Refresh()
        UploadSuppliersToSage()
    End Sub

    Private Sub btnUploadJournals_Click(sender As Object, e As EventArgs) Handles btnUploadJournals.Click
        txtMessage.Text = "Starting Upload Journals To Sage"
        Me.Refresh()
        UploadJournalsToSage()
    End Sub

    Private Sub btnUploadInterJournals_Click(sender As Object, e As EventArgs) Handles btnUploadInterJournals.Click
        txtMessage.Text = "Starting Upload Inter Journals To Sage"
        Me.Refresh()
        UploadInterJournalsToSage()
    End Sub

    Private Sub btnUploadPOInvoices_Click(sender As Object, e As EventArgs) Handles btnUploadPOInvoices.Click
        txtMessage.Text = "Starting Upload Purchase Batch Invoices To Sage"
        Me.Refresh()
        UploadPOInvoicesToSage()
    End Sub

    Private Sub btnUploadPurchaseCredits_Click(sender As Object, e As EventArgs) Handles btnUploadPurchaseCredits.Click
        txtMessage.Text = "Starting Upload Purchase Batch Credits To Sage"
        Me.Refresh()
        UploadPOCreditsToSage()
    End Sub

    Private Sub btnUploadPurchaseOrders_Click(sender As Object, e As EventArgs) Handles btnUploadPurchaseOrders.Click
        txtMessage.Text = "Starting Upload Purchase Orders To Sage"
        Me.Refresh()
        UploadPOsToSage()
    End Sub

    Private Sub btnUploadSOInvoices_Click(sender As Object, e As EventArgs) Handles btnUploadSOInvoices.Click
        txtMessage.Text = "Starting Upload Sales Batch Invoices To Sage"
        Me.Refresh()
        UploadSOInvoicesToSage()
    End Sub

    Private Sub btnUploadSalesCredits_Click(sender As Object, e As EventArgs) Handles btnUploadSalesCredits.Click
        txtMessage.Text = "Starting Upload Sales Credits To Sage"
        Me.Refresh()
        UploadSalesCreditsToSage()
    End Sub

    Private Sub btnUploadSalesOrders_Click(sender As Object, e As EventArgs) Handles btnUploadSalesOrders.Click
        txtMessage.Text = "Starting Upload of Sales Orders To Sage"
        Me.Refresh()
        UploadSalesOrdersToSage()
    End Sub

    Private Sub btnUploadProductInvoices_Click(sender As Object, e As EventArgs) Handles btnUploadProductInvoices.Click
        txtMessage.Text = "Starting Upload of Product Invoices To Sage"
        Me.Refresh()
        UploadProductInvoicesToSage()
    End Sub

    Private Sub btnUploadCreditNotes_Click(sender As Object, e As EventArgs) Handles btnUploadCreditNotes.Click
        txtMessage.Text = "Starting Upload of Credit Notes To Sage"
        Me.Refresh()
        UploadProductCreditsToSage()
    End Sub

    Private Sub btnUploadSalesOrderReturns_Click(sender As Object, e As EventArgs) Handles btnUploadSalesOrderReturns.Click
        txtMessage.Text = "Starting Upload of Sales Order Returns To Sage"
        Me.Refresh()
        UploadSalesOrderReturnsToSage()
    End Sub

    Private Sub btnUploadProducts_Click(sender As Object, e As EventArgs) Handles btnUploadProducts.Click
        txtMessage.Text = "Starting Upload of Products To Sage"
        Me.Refresh()
        UploadProductsToSage()
    End Sub

    Private Sub btnUploadStockTransfers_Click(sender As Object, e As EventArgs) Handles btnUploadStockTransfers.Click
        txtMessage.Text = "Starting Upload of Stock Trans To Sage"
        Me.Refresh()
        UploadStockTransToSage()
    End Sub

    Private Sub btnUploadStkAdjs_Click(sender As Object, e As EventArgs) Handles btnUploadStkAdjs.Click
        txtMessage.Text = "Starting Upload of Stock Adjs To Sage"
        Me.Refresh()
        UploadStockAdjsToSage()
    End Sub

    Private Sub btnUploadSalesReceipts_Click_1(sender As Object, e As EventArgs) Handles btnUploadSalesReceipts.Click
        txtMessage.Text = "Starting Upload Sales Receipts (Bank) To Sage"
        Me.Refresh()
        UploadSalesReceiptsToSage()
    End Sub

    Private Sub btnUploadSalesPayments_Click(sender As Object, e As EventArgs) Handles btnUploadSalesPayments.Click
        txtMessage.Text = "Starting Upload Sales Payments (Bank) To Sage"
        Me.Refresh()
        UploadSalesPaymentsToSage()
    End Sub

    Private Sub btnUploadBOMs_Click(sender As Object, e As EventArgs) Handles btnUploadBOMs.Click
        txtMessage.Text = "Starting Upload of BOMs To Sage"
        Me.Refresh()
        UploadBOMsToSage()
    End Sub

    Private Sub btnOpenExcelFile_Click(sender As Object, e As EventArgs) Handles btnOpenExcelFile.Click
        Try
            WriteLog("Opening default load Excel file", "No", "System", "INFO", "", "")
            txtMessage.Text = "Opening default load Excel file"
            ' Surrounding spaces in the configured path are removed. If the key is missing, Trim
            ' returns an empty string, File.Exists is False, and nothing opens.
            Dim InputFilePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path"))
            If System.IO.File.Exists(InputFilePath) = True Then
                ' Opens the file with its associated application. A missing file gets no message
                ' apart from "Opening default load Excel file" above.
                System.Diagnostics.Process.Start(InputFilePath)
            End If
        Catch ex As Exception
            ' Logs only fixed text, not ex, so the cause of the failure is not recorded.
            WriteLog("Error opening default load Excel file", "Yes", "System", "ERROR", "", "")
            txtMessage.Text = "Error opening default load Excel file"
        End Try
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposes the designer's component container only on an explicit Dispose, not during
        ' finalization.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
