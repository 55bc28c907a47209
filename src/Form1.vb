' Starts the Windows Forms program and holds the session state of its main form. Main first runs
' FindCore200, then sets up visual styles and shows a splash screen while Form1 is built. It then
' hands the form to the message loop. Form1's fields carry constants naming a registry location
' and a resolver type and method, licence and login state, a Sage.Accounting.Application created
' along with the form, one Boolean per kind of record, and integer flag constants. The splash
' stays up for as long as Form1's constructor takes, field initializers and InitializeComponent
' included.
Imports Sage.Accounting.Common
Imports Sage.Accounting
Imports System.Math
Imports System.Reflection.Assembly
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Runtime.ExceptionServices
Imports InteractiveStudios.QlmLicenseLib
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.PurchaseOrderProcessing
Imports Sage.Accounting.PayrollProcessing
Imports System.Threading.Thread
Imports System.Configuration.ConfigurationManager
Imports ZenneTec.ConfigHandler
Imports System.Runtime.InteropServices
Imports Sage.Common.Utilities

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1

    Inherits System.Windows.Forms.Form
    Const REG_PATH As String = "Software\Sage\MMS"
    Const REGKEY_VALUE As String = "ClientInstallLocation"
    Const DEFAULT_ASSEMBLY As String = "Sage.Common.dll"
    Const ASSEMBLY_RESOLVER As String = "Sage.Common.Utilities.AssemblyResolver"
    Const RESOLVER_METHOD As String = "GetResolver"
    Private license As InteractiveStudios.QlmLicenseLib.QlmLicense
    Private bValidKey As Boolean
    Private DaysLeft As Integer
    Private UserName As String
    Private Password As String
    Private Comp As Integer
    ''' <summary>
    ''' This initializer runs inside Form1's constructor before InitializeComponent. So the object
    ''' is created while the splash is still showing, and only after Main has called FindCore200.
    ''' </summary>
    Private oApplication As New Sage.Accounting.Application
    Private UpdateAvailable As Boolean = False
    Dim IsMultiCompany As Boolean = False
    Dim IsAll As Boolean = False
    Dim IsCustomers As Boolean = False
    Dim ISSuppliers As Boolean = False
    Dim IsProducts As Boolean = False
    Dim IsPurchaseInvoices As Boolean = False
    Dim IsSalesInvoices As Boolean = False
    Dim IsServiceInvoices As Boolean = False
    Dim IsProductInvoices As Boolean = False
    Dim IsProductCredits As Boolean = False
    Dim IsJournals As Boolean = False
    Dim IsStockAdjs As Boolean = False
    Dim IsStockTrans As Boolean = False
    Dim IsPriceLists As Boolean = False
    Dim IsPurchaseOrders As Boolean = False
    Dim IsSalesOrders As Boolean = False
    Dim IsSalesOrderReturns As Boolean = False
    Dim IsBankReceipts As Boolean = False
    Dim IsBankPayments As Boolean = False
    Dim IsBOMs As Boolean = False
    Dim IsSalesReceipts As Boolean = False
    Dim IsSalesPayments As Boolean = False
    Dim IsPurchaseReceipts As Boolean = False
    Dim IsPurchasePayments As Boolean = False
    Dim IsPurchaseCredits As Boolean = False
    Dim IsSalesCredits As Boolean = False
    Dim IsProjects As Boolean = False
    Dim IsTrial As Boolean = False
    Dim IsSalesReceiptsOnAccount As Boolean = False
    Private salesAllocationAdjustment As Sage.Accounting.SalesLedger.SalesAllocationAdjustment = Nothing
    Dim IsCommandParams As Boolean = False

    ''' <summary>
    ''' These flags are powers of two, so they can be combined with Or and tested with And. For
    ''' example, Products Or PurchaseInvoices is 64 Or 128 = 192, and 192 And 64 is non-zero, which
    ''' shows Products is set.
    ''' </summary>
    Const All As Integer = 1
    Const Trial As Integer = 2
    Const MultiComp As Integer = 4

    Const Suppliers As Integer = 16

    Const Products As Integer = 64
    Const PurchaseInvoices As Integer = 128



    ''' <summary>
    ''' Values start again at 2 here, so CommandParams, Trial and ProductInvoices all equal 2. A
    ''' value only has meaning together with the group it was taken from.
    ''' </summary>
    Const CommandParams As Integer = 2
    Const SalesOrders As Integer = 4
    Const BOMs As Integer = 8
    Const SalesOrderReturns As Integer = 16
    Const StockTrans As Integer = 32
    Const StockAdjs As Integer = 64


    Const ProductInvoices As Integer = 2
    Const ProductCredits As Integer = 4
    Const PurchaseOrders As Integer = 8

    Dim StockItemKey As Long
    Dim WholesaleKey As Long

    Dim TargetPosition As Integer
    Dim FirstSearch As Boolean
    Dim OldSearchText As String

    Dim EmailStr As New System.Text.StringBuilder
    Dim SendEmails As Boolean
    Dim EmailAddressProvided As String = ""
    Dim ProcessCmdLineProcess As Boolean = False
    Dim ExcelDeleteOnExit As Boolean = False
    Dim LoadLimit As Integer = 999999
    Dim CompName As String
    Dim VersionNumber As String = "2024.05.1"
    Dim SageVersion As String = "2024R1"

    Private components As System.ComponentModel.IContainer
    Friend WithEvents btnDisconnectAndStayIn As System.Windows.Forms.Button
    Friend WithEvents btnOpenExcelFile As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for the clipboard, drag-and-drop and common
    ''' dialogs.
    ''' </summary>
    <System.STAThread()> _
    Public Shared Sub Main()
        FindCore200()
        System.Windows.Forms.Application.EnableVisualStyles()
        ' This must run before the first window is created, which is why it comes before the
        ' splash; called later, it throws InvalidOperationException.
        System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)
        ' No message loop is running yet, so Refresh paints the splash at once instead of leaving
        ' it blank while the next line blocks.
        Dim splash As New SplashScreen1 : splash.Show() : splash.Refresh()
        ' The splash closes only when the constructor returns. Application.Run then shows mainForm
        ' and ends the program when that form closes.
        Dim mainForm As New Form1() : splash.Close()
        System.Windows.Forms.Application.Run(mainForm)
    End Sub

End Class
