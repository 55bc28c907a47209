Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents btnUploadInterStkTrans As System.Windows.Forms.Button
    Friend WithEvents btnUploadInterSIInvoices As System.Windows.Forms.Button
    Friend WithEvents btnUploadInterJournals As System.Windows.Forms.Button
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents btnCompUpdate As System.Windows.Forms.Button
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents PanelCompanies As System.Windows.Forms.Panel
    Friend WithEvents PanelSettings As System.Windows.Forms.Panel
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtConfigSageInstallFolder As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents txtConfigInterCompanyJournals As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtConfigCompanyFilePath As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtConfigExcelFilePath As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtConfigConnectorInstallationFolderPath As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtConfigLicenseKey As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtConfigGUID As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtConfigLogInfo As System.Windows.Forms.TextBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents btnSaveConfig As System.Windows.Forms.Button
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents btnRequestLicense As System.Windows.Forms.Button
    Friend WithEvents txtLicenseRequestMessage As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenseEmail As System.Windows.Forms.TextBox
    Friend WithEvents txtLicensePhone As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenseYourName As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenseNoComps As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenseMachineName As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenseCompName As System.Windows.Forms.TextBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents txtLicenseOS As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents btnSelectComp As System.Windows.Forms.Button
    Friend WithEvents btnReadSageCompanies As System.Windows.Forms.Button
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtConfigSMTPToAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtConfigSMTPFromAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtConfigSMTPPort As System.Windows.Forms.TextBox
    Friend WithEvents txtConfigSMTPHost As System.Windows.Forms.TextBox
    Friend WithEvents btnTestEmail As System.Windows.Forms.Button
    Friend WithEvents chkSendEmails As System.Windows.Forms.CheckBox

    'Lays out the form: status line on top, Sage buttons and upload groups on the left, tabs on the right.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.txtMessage = New System.Windows.Forms.TextBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.btnSageLogin = New System.Windows.Forms.Button()
        Me.btnDisconnectAndStayIn = New System.Windows.Forms.Button()
        Me.btnOpenExcelFile = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.GroupBoxCustomers = New System.Windows.Forms.GroupBox()
        Me.btnUploadCustomers = New System.Windows.Forms.Button()
        Me.btnUploadSalesOrders = New System.Windows.Forms.Button()
        Me.btnUploadSOInvoices = New System.Windows.Forms.Button()
        Me.btnUploadSalesCredits = New System.Windows.Forms.Button()
        Me.btnUploadSalesOrderReturns = New System.Windows.Forms.Button()
        Me.btnUploadSalesReceipts = New System.Windows.Forms.Button()
        Me.btnUploadSalesPayments = New System.Windows.Forms.Button()
        Me.btnUploadSalesReceiptsOnAccount = New System.Windows.Forms.Button()
        Me.GroupBoxSuppliers = New System.Windows.Forms.GroupBox()
        Me.btnUploadSuppliers = New System.Windows.Forms.Button()
        Me.btnUploadPurchaseOrders = New System.Windows.Forms.Button()
        Me.btnUploadPOInvoices = New System.Windows.Forms.Button()
        Me.btnUploadPurchaseCredits = New System.Windows.Forms.Button()
        Me.btnUploadPurchaseReceipts = New System.Windows.Forms.Button()
        Me.btnUploadPurchasePayments = New System.Windows.Forms.Button()
        Me.btnTestPO = New System.Windows.Forms.Button()
        Me.GroupBoxProducts = New System.Windows.Forms.GroupBox()
        Me.btnUploadProducts = New System.Windows.Forms.Button()
        Me.btnUploadStockTransfers = New System.Windows.Forms.Button()
        Me.btnUploadStkAdjs = New System.Windows.Forms.Button()
        Me.btnUploadProductInvoices = New System.Windows.Forms.Button()
        Me.btnUploadCreditNotes = New System.Windows.Forms.Button()
        Me.btnUploadServiceInvoices = New System.Windows.Forms.Button()
        Me.GroupBoxNominal = New System.Windows.Forms.GroupBox()
        Me.btnUploadJournals = New System.Windows.Forms.Button()
        Me.GroupBoxmanufacturing = New System.Windows.Forms.GroupBox()
        Me.btnUploadBOMs = New System.Windows.Forms.Button()
        Me.GroupBoxMisc = New System.Windows.Forms.GroupBox()
        Me.btnUploadProjects = New System.Windows.Forms.Button()
        Me.btnUploadPriceLists = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.ChkShowErrorLinesOnly = New System.Windows.Forms.CheckBox()
        Me.txtSearchText = New System.Windows.Forms.TextBox()
        Me.btnLogSearch = New System.Windows.Forms.Button()
        Me.btnStartNewLogFile = New System.Windows.Forms.Button()
        Me.txtDisplayLog = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBoxMultiCustomers = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnUploadInterSIInvoices = New System.Windows.Forms.Button()
        Me.GroupBoxMultiNominal = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnUploadInterJournals = New System.Windows.Forms.Button()
        Me.GroupBoxMultiProducts = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnUploadInterStkTrans = New System.Windows.Forms.Button()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.PanelCompanies = New System.Windows.Forms.Panel()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.btnReadSageCompanies = New System.Windows.Forms.Button()
        Me.btnSelectComp = New System.Windows.Forms.Button()
        Me.btnCompUpdate = New System.Windows.Forms.Button()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.PanelSettings = New System.Windows.Forms.Panel()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtConfigSageInstallFolder = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtConfigLogInfo = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtConfigGUID = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtConfigLicenseKey = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtConfigConnectorInstallationFolderPath = New System.Windows.Forms.TextBox()
        Me.btnSelectInstallPath = New System.Windows.Forms.Button()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtConfigExcelFilePath = New System.Windows.Forms.TextBox()
        Me.btnSelectExcelFile = New System.Windows.Forms.Button()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtConfigCompanyFilePath = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtConfigInterCompanyJournals = New System.Windows.Forms.TextBox()
        Me.chkDeleteExcelOnExit = New System.Windows.Forms.CheckBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkSendEmails = New System.Windows.Forms.CheckBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.txtConfigSMTPHost = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.txtConfigSMTPPort = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.txtConfigSMTPFromAddress = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.txtConfigSMTPToAddress = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtConfigSMTPPassword = New System.Windows.Forms.TextBox()
        Me.chkConfigSMTPUseSSL = New System.Windows.Forms.CheckBox()
        Me.btnTestEmail = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.btnSaveConfig = New System.Windows.Forms.Button()
        Me.TabPage6 = New System.Windows.Forms.TabPage()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.txtLicenseMachineName = New System.Windows.Forms.TextBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.txtLicenseOS = New System.Windows.Forms.TextBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.txtLicenseCompName = New System.Windows.Forms.TextBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.txtLicenseNoComps = New System.Windows.Forms.TextBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.txtLicenseYourName = New System.Windows.Forms.TextBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.txtLicenseEmail = New System.Windows.Forms.TextBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.txtLicensePhone = New System.Windows.Forms.TextBox()
        Me.btnRequestLicense = New System.Windows.Forms.Button()
        Me.txtLicenseRequestMessage = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.OpenFileDialog2 = New System.Windows.Forms.OpenFileDialog()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.GroupBoxCustomers.SuspendLayout()
        Me.GroupBoxSuppliers.SuspendLayout()
        Me.GroupBoxProducts.SuspendLayout()
        Me.GroupBoxNominal.SuspendLayout()
        Me.GroupBoxmanufacturing.SuspendLayout()
        Me.GroupBoxMisc.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBoxMultiCustomers.SuspendLayout()
        Me.GroupBoxMultiNominal.SuspendLayout()
        Me.GroupBoxMultiProducts.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.PanelCompanies.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage5.SuspendLayout()
        Me.PanelSettings.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.SuspendLayout()
        'txtMessage: status line
        Me.txtMessage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMessage.Location = New System.Drawing.Point(8, 8)
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ReadOnly = True
        Me.txtMessage.Size = New System.Drawing.Size(984, 20)
        Me.txtMessage.TabIndex = 0
        Me.txtMessage.TabStop = False
        'SplitContainer1: left = Sage buttons and uploads, right = tabs
        Me.SplitContainer1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(8, 34)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Panel2.Controls.Add(Me.TabControl1)
        Me.SplitContainer1.Size = New System.Drawing.Size(984, 658)
        Me.SplitContainer1.SplitterDistance = 400
        Me.SplitContainer1.TabIndex = 1
        'SplitContainer2: top = Sage buttons, bottom = upload groups
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnSageLogin)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnDisconnectAndStayIn)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnOpenExcelFile)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btnExit)
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBoxCustomers)
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBoxSuppliers)
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBoxProducts)
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBoxNominal)
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBoxmanufacturing)
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBoxMisc)
        Me.SplitContainer2.Size = New System.Drawing.Size(400, 658)
        Me.SplitContainer2.SplitterDistance = 76
        Me.SplitContainer2.TabIndex = 0
        Me.btnSageLogin.Location = New System.Drawing.Point(6, 6)
        Me.btnSageLogin.Name = "btnSageLogin"
        Me.btnSageLogin.Size = New System.Drawing.Size(190, 30)
        Me.btnSageLogin.TabIndex = 0
        Me.btnSageLogin.Text = "Login to Sage"
        Me.btnDisconnectAndStayIn.Location = New System.Drawing.Point(202, 6)
        Me.btnDisconnectAndStayIn.Name = "btnDisconnectAndStayIn"
        Me.btnDisconnectAndStayIn.Size = New System.Drawing.Size(190, 30)
        Me.btnDisconnectAndStayIn.TabIndex = 1
        Me.btnDisconnectAndStayIn.Text = "Disconnect from Sage"
        Me.btnOpenExcelFile.Location = New System.Drawing.Point(6, 40)
        Me.btnOpenExcelFile.Name = "btnOpenExcelFile"
        Me.btnOpenExcelFile.Size = New System.Drawing.Size(190, 30)
        Me.btnOpenExcelFile.TabIndex = 2
        Me.btnOpenExcelFile.Text = "Open Excel File"
        Me.btnExit.Location = New System.Drawing.Point(202, 40)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(190, 30)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "Exit"
        'GroupBoxCustomers: buttons 182x26 in two columns (x 8 / 198), rows every 30 from y 20
        Me.GroupBoxCustomers.Controls.Add(Me.btnUploadCustomers)
        Me.GroupBoxCustomers.Controls.Add(Me.btnUploadSalesOrders)
        Me.GroupBoxCustomers.Controls.Add(Me.btnUploadSOInvoices)
        Me.GroupBoxCustomers.Controls.Add(Me.btnUploadSalesCredits)
        Me.GroupBoxCustomers.Controls.Add(Me.btnUploadSalesOrderReturns)
        Me.GroupBoxCustomers.Controls.Add(Me.btnUploadSalesReceipts)
        Me.GroupBoxCustomers.Controls.Add(Me.btnUploadSalesPayments)
        Me.GroupBoxCustomers.Controls.Add(Me.btnUploadSalesReceiptsOnAccount)
        Me.GroupBoxCustomers.Location = New System.Drawing.Point(6, 4)
        Me.GroupBoxCustomers.Name = "GroupBoxCustomers"
        Me.GroupBoxCustomers.Size = New System.Drawing.Size(388, 144)
        Me.GroupBoxCustomers.TabIndex = 0
        Me.GroupBoxCustomers.Text = "Customers / Sales"
        Me.btnUploadCustomers.Enabled = False
        Me.btnUploadCustomers.Location = New System.Drawing.Point(8, 20)
        Me.btnUploadCustomers.Name = "btnUploadCustomers"
        Me.btnUploadCustomers.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadCustomers.TabIndex = 0
        Me.btnUploadCustomers.Text = "Upload Customers"
        Me.btnUploadSalesOrders.Enabled = False
        Me.btnUploadSalesOrders.Location = New System.Drawing.Point(198, 20)
        Me.btnUploadSalesOrders.Name = "btnUploadSalesOrders"
        Me.btnUploadSalesOrders.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadSalesOrders.TabIndex = 1
        Me.btnUploadSalesOrders.Text = "Upload Sales Orders"
        Me.btnUploadSOInvoices.Enabled = False
        Me.btnUploadSOInvoices.Location = New System.Drawing.Point(8, 50)
        Me.btnUploadSOInvoices.Name = "btnUploadSOInvoices"
        Me.btnUploadSOInvoices.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadSOInvoices.TabIndex = 2
        Me.btnUploadSOInvoices.Text = "Upload Sales Invoices"
        Me.btnUploadSalesCredits.Enabled = False
        Me.btnUploadSalesCredits.Location = New System.Drawing.Point(198, 50)
        Me.btnUploadSalesCredits.Name = "btnUploadSalesCredits"
        Me.btnUploadSalesCredits.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadSalesCredits.TabIndex = 3
        Me.btnUploadSalesCredits.Text = "Upload Sales Credits"
        Me.btnUploadSalesOrderReturns.Enabled = False
        Me.btnUploadSalesOrderReturns.Location = New System.Drawing.Point(8, 80)
        Me.btnUploadSalesOrderReturns.Name = "btnUploadSalesOrderReturns"
        Me.btnUploadSalesOrderReturns.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadSalesOrderReturns.TabIndex = 4
        Me.btnUploadSalesOrderReturns.Text = "Upload Sales Order Returns"
        Me.btnUploadSalesReceipts.Enabled = False
        Me.btnUploadSalesReceipts.Location = New System.Drawing.Point(198, 80)
        Me.btnUploadSalesReceipts.Name = "btnUploadSalesReceipts"
        Me.btnUploadSalesReceipts.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadSalesReceipts.TabIndex = 5
        Me.btnUploadSalesReceipts.Text = "Upload Sales Receipts"
        Me.btnUploadSalesPayments.Enabled = False
        Me.btnUploadSalesPayments.Location = New System.Drawing.Point(8, 110)
        Me.btnUploadSalesPayments.Name = "btnUploadSalesPayments"
        Me.btnUploadSalesPayments.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadSalesPayments.TabIndex = 6
        Me.btnUploadSalesPayments.Text = "Upload Sales Payments"
        'No job handles this button: kept disabled and hidden
        Me.btnUploadSalesReceiptsOnAccount.Enabled = False
        Me.btnUploadSalesReceiptsOnAccount.Location = New System.Drawing.Point(198, 110)
        Me.btnUploadSalesReceiptsOnAccount.Name = "btnUploadSalesReceiptsOnAccount"
        Me.btnUploadSalesReceiptsOnAccount.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadSalesReceiptsOnAccount.TabIndex = 7
        Me.btnUploadSalesReceiptsOnAccount.Text = "Upload Receipts on Account"
        Me.btnUploadSalesReceiptsOnAccount.Visible = False
        'GroupBoxSuppliers
        Me.GroupBoxSuppliers.Controls.Add(Me.btnUploadSuppliers)
        Me.GroupBoxSuppliers.Controls.Add(Me.btnUploadPurchaseOrders)
        Me.GroupBoxSuppliers.Controls.Add(Me.btnUploadPOInvoices)
        Me.GroupBoxSuppliers.Controls.Add(Me.btnUploadPurchaseCredits)
        Me.GroupBoxSuppliers.Controls.Add(Me.btnUploadPurchaseReceipts)
        Me.GroupBoxSuppliers.Controls.Add(Me.btnUploadPurchasePayments)
        Me.GroupBoxSuppliers.Controls.Add(Me.btnTestPO)
        Me.GroupBoxSuppliers.Location = New System.Drawing.Point(6, 152)
        Me.GroupBoxSuppliers.Name = "GroupBoxSuppliers"
        Me.GroupBoxSuppliers.Size = New System.Drawing.Size(388, 84)
        Me.GroupBoxSuppliers.TabIndex = 1
        Me.GroupBoxSuppliers.Text = "Suppliers / Purchases"
        Me.btnUploadSuppliers.Enabled = False
        Me.btnUploadSuppliers.Location = New System.Drawing.Point(8, 20)
        Me.btnUploadSuppliers.Name = "btnUploadSuppliers"
        Me.btnUploadSuppliers.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadSuppliers.TabIndex = 0
        Me.btnUploadSuppliers.Text = "Upload Suppliers"
        Me.btnUploadPurchaseOrders.Enabled = False
        Me.btnUploadPurchaseOrders.Location = New System.Drawing.Point(198, 20)
        Me.btnUploadPurchaseOrders.Name = "btnUploadPurchaseOrders"
        Me.btnUploadPurchaseOrders.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadPurchaseOrders.TabIndex = 1
        Me.btnUploadPurchaseOrders.Text = "Upload Purchase Orders"
        Me.btnUploadPOInvoices.Enabled = False
        Me.btnUploadPOInvoices.Location = New System.Drawing.Point(8, 50)
        Me.btnUploadPOInvoices.Name = "btnUploadPOInvoices"
        Me.btnUploadPOInvoices.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadPOInvoices.TabIndex = 2
        Me.btnUploadPOInvoices.Text = "Upload Purchase Invoices"
        Me.btnUploadPurchaseCredits.Enabled = False
        Me.btnUploadPurchaseCredits.Location = New System.Drawing.Point(198, 50)
        Me.btnUploadPurchaseCredits.Name = "btnUploadPurchaseCredits"
        Me.btnUploadPurchaseCredits.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadPurchaseCredits.TabIndex = 3
        Me.btnUploadPurchaseCredits.Text = "Upload Purchase Credits"
        'No job handles these three buttons: kept disabled and hidden
        Me.btnUploadPurchaseReceipts.Enabled = False
        Me.btnUploadPurchaseReceipts.Location = New System.Drawing.Point(8, 80)
        Me.btnUploadPurchaseReceipts.Name = "btnUploadPurchaseReceipts"
        Me.btnUploadPurchaseReceipts.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadPurchaseReceipts.TabIndex = 4
        Me.btnUploadPurchaseReceipts.Text = "Upload Purchase Receipts"
        Me.btnUploadPurchaseReceipts.Visible = False
        Me.btnUploadPurchasePayments.Enabled = False
        Me.btnUploadPurchasePayments.Location = New System.Drawing.Point(198, 80)
        Me.btnUploadPurchasePayments.Name = "btnUploadPurchasePayments"
        Me.btnUploadPurchasePayments.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadPurchasePayments.TabIndex = 5
        Me.btnUploadPurchasePayments.Text = "Upload Purchase Payments"
        Me.btnUploadPurchasePayments.Visible = False
        Me.btnTestPO.Enabled = False
        Me.btnTestPO.Location = New System.Drawing.Point(8, 110)
        Me.btnTestPO.Name = "btnTestPO"
        Me.btnTestPO.Size = New System.Drawing.Size(182, 26)
        Me.btnTestPO.TabIndex = 6
        Me.btnTestPO.Text = "Test Purchase Order"
        Me.btnTestPO.Visible = False
        'GroupBoxProducts
        Me.GroupBoxProducts.Controls.Add(Me.btnUploadProducts)
        Me.GroupBoxProducts.Controls.Add(Me.btnUploadStockTransfers)
        Me.GroupBoxProducts.Controls.Add(Me.btnUploadStkAdjs)
        Me.GroupBoxProducts.Controls.Add(Me.btnUploadProductInvoices)
        Me.GroupBoxProducts.Controls.Add(Me.btnUploadCreditNotes)
        Me.GroupBoxProducts.Controls.Add(Me.btnUploadServiceInvoices)
        Me.GroupBoxProducts.Location = New System.Drawing.Point(6, 240)
        Me.GroupBoxProducts.Name = "GroupBoxProducts"
        Me.GroupBoxProducts.Size = New System.Drawing.Size(388, 114)
        Me.GroupBoxProducts.TabIndex = 2
        Me.GroupBoxProducts.Text = "Products / Stock"
        Me.btnUploadProducts.Enabled = False
        Me.btnUploadProducts.Location = New System.Drawing.Point(8, 20)
        Me.btnUploadProducts.Name = "btnUploadProducts"
        Me.btnUploadProducts.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadProducts.TabIndex = 0
        Me.btnUploadProducts.Text = "Upload Products"
        Me.btnUploadStockTransfers.Enabled = False
        Me.btnUploadStockTransfers.Location = New System.Drawing.Point(198, 20)
        Me.btnUploadStockTransfers.Name = "btnUploadStockTransfers"
        Me.btnUploadStockTransfers.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadStockTransfers.TabIndex = 1
        Me.btnUploadStockTransfers.Text = "Upload Stock Transfers"
        Me.btnUploadStkAdjs.Enabled = False
        Me.btnUploadStkAdjs.Location = New System.Drawing.Point(8, 50)
        Me.btnUploadStkAdjs.Name = "btnUploadStkAdjs"
        Me.btnUploadStkAdjs.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadStkAdjs.TabIndex = 2
        Me.btnUploadStkAdjs.Text = "Upload Stock Adjustments"
        Me.btnUploadProductInvoices.Enabled = False
        Me.btnUploadProductInvoices.Location = New System.Drawing.Point(198, 50)
        Me.btnUploadProductInvoices.Name = "btnUploadProductInvoices"
        Me.btnUploadProductInvoices.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadProductInvoices.TabIndex = 3
        Me.btnUploadProductInvoices.Text = "Upload Product Invoices"
        Me.btnUploadCreditNotes.Enabled = False
        Me.btnUploadCreditNotes.Location = New System.Drawing.Point(8, 80)
        Me.btnUploadCreditNotes.Name = "btnUploadCreditNotes"
        Me.btnUploadCreditNotes.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadCreditNotes.TabIndex = 4
        Me.btnUploadCreditNotes.Text = "Upload Product Credits"
        'No job handles this button: kept disabled and hidden
        Me.btnUploadServiceInvoices.Enabled = False
        Me.btnUploadServiceInvoices.Location = New System.Drawing.Point(198, 80)
        Me.btnUploadServiceInvoices.Name = "btnUploadServiceInvoices"
        Me.btnUploadServiceInvoices.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadServiceInvoices.TabIndex = 5
        Me.btnUploadServiceInvoices.Text = "Upload Service Invoices"
        Me.btnUploadServiceInvoices.Visible = False
        'GroupBoxNominal and GroupBoxmanufacturing, side by side
        Me.GroupBoxNominal.Controls.Add(Me.btnUploadJournals)
        Me.GroupBoxNominal.Location = New System.Drawing.Point(6, 358)
        Me.GroupBoxNominal.Name = "GroupBoxNominal"
        Me.GroupBoxNominal.Size = New System.Drawing.Size(191, 54)
        Me.GroupBoxNominal.TabIndex = 3
        Me.GroupBoxNominal.Text = "Nominal"
        Me.btnUploadJournals.Enabled = False
        Me.btnUploadJournals.Location = New System.Drawing.Point(8, 20)
        Me.btnUploadJournals.Name = "btnUploadJournals"
        Me.btnUploadJournals.Size = New System.Drawing.Size(175, 26)
        Me.btnUploadJournals.TabIndex = 0
        Me.btnUploadJournals.Text = "Upload Journals"
        Me.GroupBoxmanufacturing.Controls.Add(Me.btnUploadBOMs)
        Me.GroupBoxmanufacturing.Location = New System.Drawing.Point(203, 358)
        Me.GroupBoxmanufacturing.Name = "GroupBoxmanufacturing"
        Me.GroupBoxmanufacturing.Size = New System.Drawing.Size(191, 54)
        Me.GroupBoxmanufacturing.TabIndex = 4
        Me.GroupBoxmanufacturing.Text = "Manufacturing"
        Me.btnUploadBOMs.Enabled = False
        Me.btnUploadBOMs.Location = New System.Drawing.Point(8, 20)
        Me.btnUploadBOMs.Name = "btnUploadBOMs"
        Me.btnUploadBOMs.Size = New System.Drawing.Size(175, 26)
        Me.btnUploadBOMs.TabIndex = 0
        Me.btnUploadBOMs.Text = "Upload BOMs"
        'GroupBoxMisc: no job handles its buttons, so the box is hidden
        Me.GroupBoxMisc.Controls.Add(Me.btnUploadProjects)
        Me.GroupBoxMisc.Controls.Add(Me.btnUploadPriceLists)
        Me.GroupBoxMisc.Location = New System.Drawing.Point(6, 416)
        Me.GroupBoxMisc.Name = "GroupBoxMisc"
        Me.GroupBoxMisc.Size = New System.Drawing.Size(388, 54)
        Me.GroupBoxMisc.TabIndex = 5
        Me.GroupBoxMisc.Text = "Miscellaneous"
        Me.GroupBoxMisc.Visible = False
        Me.btnUploadProjects.Enabled = False
        Me.btnUploadProjects.Location = New System.Drawing.Point(8, 20)
        Me.btnUploadProjects.Name = "btnUploadProjects"
        Me.btnUploadProjects.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadProjects.TabIndex = 0
        Me.btnUploadProjects.Text = "Upload Projects"
        Me.btnUploadProjects.Visible = False
        Me.btnUploadPriceLists.Enabled = False
        Me.btnUploadPriceLists.Location = New System.Drawing.Point(198, 20)
        Me.btnUploadPriceLists.Name = "btnUploadPriceLists"
        Me.btnUploadPriceLists.Size = New System.Drawing.Size(182, 26)
        Me.btnUploadPriceLists.TabIndex = 1
        Me.btnUploadPriceLists.Text = "Upload Price Lists"
        Me.btnUploadPriceLists.Visible = False
        'TabControl1
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Size = New System.Drawing.Size(580, 658)
        Me.TabControl1.TabIndex = 0
        'TabPage1: log
        Me.TabPage1.Controls.Add(Me.ChkShowErrorLinesOnly)
        Me.TabPage1.Controls.Add(Me.txtSearchText)
        Me.TabPage1.Controls.Add(Me.btnLogSearch)
        Me.TabPage1.Controls.Add(Me.btnStartNewLogFile)
        Me.TabPage1.Controls.Add(Me.txtDisplayLog)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(572, 632)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Log"
        Me.ChkShowErrorLinesOnly.Location = New System.Drawing.Point(6, 8)
        Me.ChkShowErrorLinesOnly.Name = "ChkShowErrorLinesOnly"
        Me.ChkShowErrorLinesOnly.Size = New System.Drawing.Size(150, 20)
        Me.ChkShowErrorLinesOnly.TabIndex = 0
        Me.ChkShowErrorLinesOnly.Text = "Show error lines only"
        Me.txtSearchText.Location = New System.Drawing.Point(162, 8)
        Me.txtSearchText.Name = "txtSearchText"
        Me.txtSearchText.Size = New System.Drawing.Size(170, 20)
        Me.txtSearchText.TabIndex = 1
        Me.btnLogSearch.Location = New System.Drawing.Point(338, 6)
        Me.btnLogSearch.Name = "btnLogSearch"
        Me.btnLogSearch.Size = New System.Drawing.Size(80, 24)
        Me.btnLogSearch.TabIndex = 2
        Me.btnLogSearch.Text = "Search"
        Me.btnStartNewLogFile.Location = New System.Drawing.Point(424, 6)
        Me.btnStartNewLogFile.Name = "btnStartNewLogFile"
        Me.btnStartNewLogFile.Size = New System.Drawing.Size(142, 24)
        Me.btnStartNewLogFile.TabIndex = 3
        Me.btnStartNewLogFile.Text = "Start New Log File"
        Me.txtDisplayLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDisplayLog.Location = New System.Drawing.Point(6, 36)
        Me.txtDisplayLog.Multiline = True
        Me.txtDisplayLog.Name = "txtDisplayLog"
        Me.txtDisplayLog.ReadOnly = True
        Me.txtDisplayLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDisplayLog.Size = New System.Drawing.Size(560, 590)
        Me.txtDisplayLog.TabIndex = 4
        Me.txtDisplayLog.WordWrap = False
        'TabPage2: inter-company (removed by Form1_Load unless the licence is multi-company)
        Me.TabPage2.Controls.Add(Me.GroupBoxMultiCustomers)
        Me.TabPage2.Controls.Add(Me.GroupBoxMultiNominal)
        Me.TabPage2.Controls.Add(Me.GroupBoxMultiProducts)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(572, 632)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Inter-company"
        Me.GroupBoxMultiCustomers.Controls.Add(Me.Label3)
        Me.GroupBoxMultiCustomers.Controls.Add(Me.btnUploadInterSIInvoices)
        Me.GroupBoxMultiCustomers.Location = New System.Drawing.Point(6, 6)
        Me.GroupBoxMultiCustomers.Name = "GroupBoxMultiCustomers"
        Me.GroupBoxMultiCustomers.Size = New System.Drawing.Size(560, 60)
        Me.GroupBoxMultiCustomers.TabIndex = 0
        Me.GroupBoxMultiCustomers.Text = "Customers / Sales"
        Me.Label3.Location = New System.Drawing.Point(8, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(340, 32)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Inter-company sales invoices are not available in this version."
        'No job handles this button: kept disabled and hidden
        Me.btnUploadInterSIInvoices.Enabled = False
        Me.btnUploadInterSIInvoices.Location = New System.Drawing.Point(356, 20)
        Me.btnUploadInterSIInvoices.Name = "btnUploadInterSIInvoices"
        Me.btnUploadInterSIInvoices.Size = New System.Drawing.Size(196, 30)
        Me.btnUploadInterSIInvoices.TabIndex = 1
        Me.btnUploadInterSIInvoices.Text = "Upload Inter-company Invoices"
        Me.btnUploadInterSIInvoices.Visible = False
        Me.GroupBoxMultiNominal.Controls.Add(Me.Label4)
        Me.GroupBoxMultiNominal.Controls.Add(Me.btnUploadInterJournals)
        Me.GroupBoxMultiNominal.Location = New System.Drawing.Point(6, 72)
        Me.GroupBoxMultiNominal.Name = "GroupBoxMultiNominal"
        Me.GroupBoxMultiNominal.Size = New System.Drawing.Size(560, 60)
        Me.GroupBoxMultiNominal.TabIndex = 1
        Me.GroupBoxMultiNominal.Text = "Nominal"
        Me.Label4.Location = New System.Drawing.Point(8, 20)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(340, 32)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Journals for several companies, from the InterJournals sheet."
        Me.btnUploadInterJournals.Location = New System.Drawing.Point(356, 20)
        Me.btnUploadInterJournals.Name = "btnUploadInterJournals"
        Me.btnUploadInterJournals.Size = New System.Drawing.Size(196, 30)
        Me.btnUploadInterJournals.TabIndex = 1
        Me.btnUploadInterJournals.Text = "Upload Inter-company Journals"
        Me.GroupBoxMultiProducts.Controls.Add(Me.Label5)
        Me.GroupBoxMultiProducts.Controls.Add(Me.btnUploadInterStkTrans)
        Me.GroupBoxMultiProducts.Location = New System.Drawing.Point(6, 138)
        Me.GroupBoxMultiProducts.Name = "GroupBoxMultiProducts"
        Me.GroupBoxMultiProducts.Size = New System.Drawing.Size(560, 60)
        Me.GroupBoxMultiProducts.TabIndex = 2
        Me.GroupBoxMultiProducts.Text = "Products / Stock"
        Me.Label5.Location = New System.Drawing.Point(8, 20)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(340, 32)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Inter-company stock transfers are not available in this version."
        'No job handles this button: kept disabled and hidden
        Me.btnUploadInterStkTrans.Enabled = False
        Me.btnUploadInterStkTrans.Location = New System.Drawing.Point(356, 20)
        Me.btnUploadInterStkTrans.Name = "btnUploadInterStkTrans"
        Me.btnUploadInterStkTrans.Size = New System.Drawing.Size(196, 30)
        Me.btnUploadInterStkTrans.TabIndex = 1
        Me.btnUploadInterStkTrans.Text = "Upload Inter-company Stock Trans"
        Me.btnUploadInterStkTrans.Visible = False
        'TabPage3: companies. The page's controls stand in one panel that fills it, so that moving the focus between
        'them stays inside the panel: Mono raises Enter on the container that holds both the old and the new focus,
        'and the page's Enter reloads the grid.
        Me.TabPage3.Controls.Add(Me.PanelCompanies)
        Me.PanelCompanies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelCompanies.Name = "PanelCompanies"
        Me.PanelCompanies.Size = New System.Drawing.Size(572, 632)
        Me.PanelCompanies.Controls.Add(Me.Label34)
        Me.PanelCompanies.Controls.Add(Me.DataGridView1)
        Me.PanelCompanies.Controls.Add(Me.btnReadSageCompanies)
        Me.PanelCompanies.Controls.Add(Me.btnSelectComp)
        Me.PanelCompanies.Controls.Add(Me.btnCompUpdate)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(572, 632)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Companies"
        Me.Label34.Location = New System.Drawing.Point(6, 6)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(560, 30)
        Me.Label34.TabIndex = 0
        Me.Label34.Text = "Sage companies and their default nominal, cost centre and department. Select a row and click 'Set Selected as Default' to upload into that company."
        Me.DataGridView1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(6, 40)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.Size = New System.Drawing.Size(560, 546)
        Me.DataGridView1.TabIndex = 1
        Me.btnReadSageCompanies.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnReadSageCompanies.Location = New System.Drawing.Point(6, 594)
        Me.btnReadSageCompanies.Name = "btnReadSageCompanies"
        Me.btnReadSageCompanies.Size = New System.Drawing.Size(180, 30)
        Me.btnReadSageCompanies.TabIndex = 2
        Me.btnReadSageCompanies.Text = "Read Companies from Sage"
        Me.btnSelectComp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSelectComp.Location = New System.Drawing.Point(192, 594)
        Me.btnSelectComp.Name = "btnSelectComp"
        Me.btnSelectComp.Size = New System.Drawing.Size(180, 30)
        Me.btnSelectComp.TabIndex = 3
        Me.btnSelectComp.Text = "Set Selected as Default"
        Me.btnCompUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCompUpdate.Location = New System.Drawing.Point(378, 594)
        Me.btnCompUpdate.Name = "btnCompUpdate"
        Me.btnCompUpdate.Size = New System.Drawing.Size(180, 30)
        Me.btnCompUpdate.TabIndex = 4
        Me.btnCompUpdate.Text = "Save Company Changes"
        'TabPage5: settings (app.config); labels 150 wide at x 8, boxes from x 160. In one panel that fills the page,
        'as on TabPage3, so that the page's Enter (which reloads the boxes) is not raised by focus moves inside it.
        Me.TabPage5.Controls.Add(Me.PanelSettings)
        Me.PanelSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelSettings.Name = "PanelSettings"
        Me.PanelSettings.Size = New System.Drawing.Size(572, 632)
        Me.PanelSettings.Controls.Add(Me.Label16)
        Me.PanelSettings.Controls.Add(Me.GroupBox2)
        Me.PanelSettings.Controls.Add(Me.GroupBox1)
        Me.PanelSettings.Controls.Add(Me.btnSaveConfig)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(572, 632)
        Me.TabPage5.TabIndex = 3
        Me.TabPage5.Text = "Settings"
        Me.Label16.Location = New System.Drawing.Point(6, 6)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(560, 20)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "Changes are written to the program's configuration file when you click Save Settings."
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.txtConfigSageInstallFolder)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me.txtConfigLogInfo)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.txtConfigGUID)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.txtConfigLicenseKey)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.txtConfigConnectorInstallationFolderPath)
        Me.GroupBox2.Controls.Add(Me.btnSelectInstallPath)
        Me.GroupBox2.Controls.Add(Me.Label13)
        Me.GroupBox2.Controls.Add(Me.txtConfigExcelFilePath)
        Me.GroupBox2.Controls.Add(Me.btnSelectExcelFile)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Controls.Add(Me.txtConfigCompanyFilePath)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.txtConfigInterCompanyJournals)
        Me.GroupBox2.Controls.Add(Me.chkDeleteExcelOnExit)
        Me.GroupBox2.Controls.Add(Me.Label22)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 30)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(560, 264)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.Text = "General"
        Me.Label6.Location = New System.Drawing.Point(8, 23)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(150, 20)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Default company number:"
        Me.txtConfigSageInstallFolder.Location = New System.Drawing.Point(160, 20)
        Me.txtConfigSageInstallFolder.Name = "txtConfigSageInstallFolder"
        Me.txtConfigSageInstallFolder.Size = New System.Drawing.Size(80, 20)
        Me.txtConfigSageInstallFolder.TabIndex = 1
        Me.Label9.Location = New System.Drawing.Point(8, 51)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(150, 20)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Logging (Yes / Error / No):"
        Me.txtConfigLogInfo.Location = New System.Drawing.Point(160, 48)
        Me.txtConfigLogInfo.Name = "txtConfigLogInfo"
        Me.txtConfigLogInfo.Size = New System.Drawing.Size(80, 20)
        Me.txtConfigLogInfo.TabIndex = 3
        Me.Label10.Location = New System.Drawing.Point(8, 79)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(150, 20)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "Product GUID:"
        Me.txtConfigGUID.Location = New System.Drawing.Point(160, 76)
        Me.txtConfigGUID.Name = "txtConfigGUID"
        Me.txtConfigGUID.Size = New System.Drawing.Size(300, 20)
        Me.txtConfigGUID.TabIndex = 5
        Me.Label11.Location = New System.Drawing.Point(8, 107)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(150, 20)
        Me.Label11.TabIndex = 6
        Me.Label11.Text = "Licence key:"
        Me.txtConfigLicenseKey.Location = New System.Drawing.Point(160, 104)
        Me.txtConfigLicenseKey.Name = "txtConfigLicenseKey"
        Me.txtConfigLicenseKey.Size = New System.Drawing.Size(300, 20)
        Me.txtConfigLicenseKey.TabIndex = 7
        Me.Label12.Location = New System.Drawing.Point(8, 135)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(150, 20)
        Me.Label12.TabIndex = 8
        Me.Label12.Text = "Connector folder (log):"
        Me.txtConfigConnectorInstallationFolderPath.Location = New System.Drawing.Point(160, 132)
        Me.txtConfigConnectorInstallationFolderPath.Name = "txtConfigConnectorInstallationFolderPath"
        Me.txtConfigConnectorInstallationFolderPath.Size = New System.Drawing.Size(300, 20)
        Me.txtConfigConnectorInstallationFolderPath.TabIndex = 9
        Me.btnSelectInstallPath.Location = New System.Drawing.Point(466, 130)
        Me.btnSelectInstallPath.Name = "btnSelectInstallPath"
        Me.btnSelectInstallPath.Size = New System.Drawing.Size(86, 24)
        Me.btnSelectInstallPath.TabIndex = 10
        Me.btnSelectInstallPath.Text = "Browse..."
        Me.Label13.Location = New System.Drawing.Point(8, 163)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(150, 20)
        Me.Label13.TabIndex = 11
        Me.Label13.Text = "Excel file:"
        Me.txtConfigExcelFilePath.Location = New System.Drawing.Point(160, 160)
        Me.txtConfigExcelFilePath.Name = "txtConfigExcelFilePath"
        Me.txtConfigExcelFilePath.Size = New System.Drawing.Size(300, 20)
        Me.txtConfigExcelFilePath.TabIndex = 12
        Me.btnSelectExcelFile.Location = New System.Drawing.Point(466, 158)
        Me.btnSelectExcelFile.Name = "btnSelectExcelFile"
        Me.btnSelectExcelFile.Size = New System.Drawing.Size(86, 24)
        Me.btnSelectExcelFile.TabIndex = 13
        Me.btnSelectExcelFile.Text = "Browse..."
        Me.Label14.Location = New System.Drawing.Point(8, 191)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(150, 20)
        Me.Label14.TabIndex = 14
        Me.Label14.Text = "Company list file:"
        Me.txtConfigCompanyFilePath.Location = New System.Drawing.Point(160, 188)
        Me.txtConfigCompanyFilePath.Name = "txtConfigCompanyFilePath"
        Me.txtConfigCompanyFilePath.Size = New System.Drawing.Size(300, 20)
        Me.txtConfigCompanyFilePath.TabIndex = 15
        Me.Label15.Location = New System.Drawing.Point(8, 219)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(150, 20)
        Me.Label15.TabIndex = 16
        Me.Label15.Text = "Inter-company journals:"
        Me.txtConfigInterCompanyJournals.Location = New System.Drawing.Point(160, 216)
        Me.txtConfigInterCompanyJournals.Name = "txtConfigInterCompanyJournals"
        Me.txtConfigInterCompanyJournals.Size = New System.Drawing.Size(80, 20)
        Me.txtConfigInterCompanyJournals.TabIndex = 17
        Me.chkDeleteExcelOnExit.Location = New System.Drawing.Point(160, 240)
        Me.chkDeleteExcelOnExit.Name = "chkDeleteExcelOnExit"
        Me.chkDeleteExcelOnExit.Size = New System.Drawing.Size(170, 20)
        Me.chkDeleteExcelOnExit.TabIndex = 18
        Me.chkDeleteExcelOnExit.Text = "Delete Excel file on exit"
        Me.Label22.Location = New System.Drawing.Point(330, 243)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(226, 18)
        Me.Label22.TabIndex = 19
        Me.Label22.Text = "(after a copy is kept in 'Safe Copies')"
        Me.GroupBox1.Controls.Add(Me.chkSendEmails)
        Me.GroupBox1.Controls.Add(Me.Label18)
        Me.GroupBox1.Controls.Add(Me.txtConfigSMTPHost)
        Me.GroupBox1.Controls.Add(Me.Label19)
        Me.GroupBox1.Controls.Add(Me.txtConfigSMTPPort)
        Me.GroupBox1.Controls.Add(Me.Label20)
        Me.GroupBox1.Controls.Add(Me.txtConfigSMTPFromAddress)
        Me.GroupBox1.Controls.Add(Me.Label21)
        Me.GroupBox1.Controls.Add(Me.txtConfigSMTPToAddress)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtConfigSMTPPassword)
        Me.GroupBox1.Controls.Add(Me.chkConfigSMTPUseSSL)
        Me.GroupBox1.Controls.Add(Me.btnTestEmail)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 300)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(560, 250)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.Text = "Email (SMTP)"
        Me.chkSendEmails.Location = New System.Drawing.Point(160, 20)
        Me.chkSendEmails.Name = "chkSendEmails"
        Me.chkSendEmails.Size = New System.Drawing.Size(300, 20)
        Me.chkSendEmails.TabIndex = 0
        Me.chkSendEmails.Text = "Send an email of the log messages"
        Me.Label18.Location = New System.Drawing.Point(8, 51)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(150, 20)
        Me.Label18.TabIndex = 1
        Me.Label18.Text = "SMTP host:"
        Me.txtConfigSMTPHost.Location = New System.Drawing.Point(160, 48)
        Me.txtConfigSMTPHost.Name = "txtConfigSMTPHost"
        Me.txtConfigSMTPHost.Size = New System.Drawing.Size(300, 20)
        Me.txtConfigSMTPHost.TabIndex = 2
        Me.Label19.Location = New System.Drawing.Point(8, 79)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(150, 20)
        Me.Label19.TabIndex = 3
        Me.Label19.Text = "SMTP port:"
        Me.txtConfigSMTPPort.Location = New System.Drawing.Point(160, 76)
        Me.txtConfigSMTPPort.Name = "txtConfigSMTPPort"
        Me.txtConfigSMTPPort.Size = New System.Drawing.Size(80, 20)
        Me.txtConfigSMTPPort.TabIndex = 4
        Me.Label20.Location = New System.Drawing.Point(8, 107)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(150, 20)
        Me.Label20.TabIndex = 5
        Me.Label20.Text = "From address:"
        Me.txtConfigSMTPFromAddress.Location = New System.Drawing.Point(160, 104)
        Me.txtConfigSMTPFromAddress.Name = "txtConfigSMTPFromAddress"
        Me.txtConfigSMTPFromAddress.Size = New System.Drawing.Size(300, 20)
        Me.txtConfigSMTPFromAddress.TabIndex = 6
        Me.Label21.Location = New System.Drawing.Point(8, 135)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(150, 20)
        Me.Label21.TabIndex = 7
        Me.Label21.Text = "To address:"
        Me.txtConfigSMTPToAddress.Location = New System.Drawing.Point(160, 132)
        Me.txtConfigSMTPToAddress.Name = "txtConfigSMTPToAddress"
        Me.txtConfigSMTPToAddress.Size = New System.Drawing.Size(300, 20)
        Me.txtConfigSMTPToAddress.TabIndex = 8
        Me.Label1.Location = New System.Drawing.Point(160, 155)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(392, 18)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Several addresses may be given, separated by commas."
        Me.Label2.Location = New System.Drawing.Point(8, 181)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(150, 20)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Password:"
        Me.txtConfigSMTPPassword.Location = New System.Drawing.Point(160, 178)
        Me.txtConfigSMTPPassword.Name = "txtConfigSMTPPassword"
        Me.txtConfigSMTPPassword.Size = New System.Drawing.Size(160, 20)
        Me.txtConfigSMTPPassword.TabIndex = 11
        Me.txtConfigSMTPPassword.UseSystemPasswordChar = True
        Me.chkConfigSMTPUseSSL.Location = New System.Drawing.Point(330, 178)
        Me.chkConfigSMTPUseSSL.Name = "chkConfigSMTPUseSSL"
        Me.chkConfigSMTPUseSSL.Size = New System.Drawing.Size(222, 20)
        Me.chkConfigSMTPUseSSL.TabIndex = 12
        Me.chkConfigSMTPUseSSL.Text = "Use SSL (log in as the From address)"
        Me.btnTestEmail.Location = New System.Drawing.Point(160, 210)
        Me.btnTestEmail.Name = "btnTestEmail"
        Me.btnTestEmail.Size = New System.Drawing.Size(130, 28)
        Me.btnTestEmail.TabIndex = 13
        Me.btnTestEmail.Text = "Send Test Email"
        Me.Label7.Location = New System.Drawing.Point(296, 216)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(256, 18)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "The test uses the saved settings."
        Me.btnSaveConfig.Location = New System.Drawing.Point(6, 558)
        Me.btnSaveConfig.Name = "btnSaveConfig"
        Me.btnSaveConfig.Size = New System.Drawing.Size(150, 30)
        Me.btnSaveConfig.TabIndex = 3
        Me.btnSaveConfig.Text = "Save Settings"
        'TabPage6: licence request
        Me.TabPage6.Controls.Add(Me.Label26)
        Me.TabPage6.Controls.Add(Me.Label27)
        Me.TabPage6.Controls.Add(Me.txtLicenseMachineName)
        Me.TabPage6.Controls.Add(Me.Label28)
        Me.TabPage6.Controls.Add(Me.txtLicenseOS)
        Me.TabPage6.Controls.Add(Me.Label29)
        Me.TabPage6.Controls.Add(Me.txtLicenseCompName)
        Me.TabPage6.Controls.Add(Me.Label30)
        Me.TabPage6.Controls.Add(Me.txtLicenseNoComps)
        Me.TabPage6.Controls.Add(Me.Label31)
        Me.TabPage6.Controls.Add(Me.txtLicenseYourName)
        Me.TabPage6.Controls.Add(Me.Label32)
        Me.TabPage6.Controls.Add(Me.txtLicenseEmail)
        Me.TabPage6.Controls.Add(Me.Label33)
        Me.TabPage6.Controls.Add(Me.txtLicensePhone)
        Me.TabPage6.Controls.Add(Me.btnRequestLicense)
        Me.TabPage6.Controls.Add(Me.txtLicenseRequestMessage)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Size = New System.Drawing.Size(572, 632)
        Me.TabPage6.TabIndex = 4
        Me.TabPage6.Text = "Licence Request"
        Me.Label26.Location = New System.Drawing.Point(6, 6)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(560, 30)
        Me.Label26.TabIndex = 0
        Me.Label26.Text = "Fill in your details and click Request Licence. The request is copied to the clipboard and opened in your email program."
        Me.Label27.Location = New System.Drawing.Point(6, 45)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(150, 20)
        Me.Label27.TabIndex = 1
        Me.Label27.Text = "Machine name:"
        Me.txtLicenseMachineName.Location = New System.Drawing.Point(160, 42)
        Me.txtLicenseMachineName.Name = "txtLicenseMachineName"
        Me.txtLicenseMachineName.Size = New System.Drawing.Size(300, 20)
        Me.txtLicenseMachineName.TabIndex = 2
        Me.Label28.Location = New System.Drawing.Point(6, 73)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(150, 20)
        Me.Label28.TabIndex = 3
        Me.Label28.Text = "OS version:"
        Me.txtLicenseOS.Location = New System.Drawing.Point(160, 70)
        Me.txtLicenseOS.Name = "txtLicenseOS"
        Me.txtLicenseOS.Size = New System.Drawing.Size(300, 20)
        Me.txtLicenseOS.TabIndex = 4
        Me.Label29.Location = New System.Drawing.Point(6, 101)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(150, 20)
        Me.Label29.TabIndex = 5
        Me.Label29.Text = "Company name:"
        Me.txtLicenseCompName.Location = New System.Drawing.Point(160, 98)
        Me.txtLicenseCompName.Name = "txtLicenseCompName"
        Me.txtLicenseCompName.Size = New System.Drawing.Size(300, 20)
        Me.txtLicenseCompName.TabIndex = 6
        Me.Label30.Location = New System.Drawing.Point(6, 129)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(150, 20)
        Me.Label30.TabIndex = 7
        Me.Label30.Text = "No. of Sage companies:"
        Me.txtLicenseNoComps.Location = New System.Drawing.Point(160, 126)
        Me.txtLicenseNoComps.Name = "txtLicenseNoComps"
        Me.txtLicenseNoComps.Size = New System.Drawing.Size(80, 20)
        Me.txtLicenseNoComps.TabIndex = 8
        Me.Label31.Location = New System.Drawing.Point(6, 157)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(150, 20)
        Me.Label31.TabIndex = 9
        Me.Label31.Text = "Your name:"
        Me.txtLicenseYourName.Location = New System.Drawing.Point(160, 154)
        Me.txtLicenseYourName.Name = "txtLicenseYourName"
        Me.txtLicenseYourName.Size = New System.Drawing.Size(300, 20)
        Me.txtLicenseYourName.TabIndex = 10
        Me.Label32.Location = New System.Drawing.Point(6, 185)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(150, 20)
        Me.Label32.TabIndex = 11
        Me.Label32.Text = "Your email:"
        Me.txtLicenseEmail.Location = New System.Drawing.Point(160, 182)
        Me.txtLicenseEmail.Name = "txtLicenseEmail"
        Me.txtLicenseEmail.Size = New System.Drawing.Size(300, 20)
        Me.txtLicenseEmail.TabIndex = 12
        Me.Label33.Location = New System.Drawing.Point(6, 213)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(150, 20)
        Me.Label33.TabIndex = 13
        Me.Label33.Text = "Your phone number:"
        Me.txtLicensePhone.Location = New System.Drawing.Point(160, 210)
        Me.txtLicensePhone.Name = "txtLicensePhone"
        Me.txtLicensePhone.Size = New System.Drawing.Size(160, 20)
        Me.txtLicensePhone.TabIndex = 14
        Me.btnRequestLicense.Location = New System.Drawing.Point(160, 240)
        Me.btnRequestLicense.Name = "btnRequestLicense"
        Me.btnRequestLicense.Size = New System.Drawing.Size(150, 30)
        Me.btnRequestLicense.TabIndex = 15
        Me.btnRequestLicense.Text = "Request Licence"
        Me.txtLicenseRequestMessage.Location = New System.Drawing.Point(6, 280)
        Me.txtLicenseRequestMessage.Multiline = True
        Me.txtLicenseRequestMessage.Name = "txtLicenseRequestMessage"
        Me.txtLicenseRequestMessage.ReadOnly = True
        Me.txtLicenseRequestMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLicenseRequestMessage.Size = New System.Drawing.Size(560, 230)
        Me.txtLicenseRequestMessage.TabIndex = 16
        'Form1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 700)
        Me.Controls.Add(Me.txtMessage)
        Me.Controls.Add(Me.SplitContainer1)
        Me.MinimumSize = New System.Drawing.Size(1016, 739)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "E2S 200 Connector"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.GroupBoxCustomers.ResumeLayout(False)
        Me.GroupBoxSuppliers.ResumeLayout(False)
        Me.GroupBoxProducts.ResumeLayout(False)
        Me.GroupBoxNominal.ResumeLayout(False)
        Me.GroupBoxmanufacturing.ResumeLayout(False)
        Me.GroupBoxMisc.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBoxMultiCustomers.ResumeLayout(False)
        Me.GroupBoxMultiNominal.ResumeLayout(False)
        Me.GroupBoxMultiProducts.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.PanelCompanies.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage5.ResumeLayout(False)
        Me.PanelSettings.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage6.ResumeLayout(False)
        Me.TabPage6.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
