' Builds OLE DB commands over one Excel workbook, whose path comes from the Excel_File_Path app
' setting, so the rest of the form can read purchase credits, purchase invoices, sales invoices,
' sales credits, sales receipts and sales payments from their worksheets. Each function picks the
' ACE provider's Excel 8.0 or Excel 12.0 mode from the file extension, opens a connection, and
' returns a prepared but unexecuted command whose connection is left open for the caller to
' execute and close. Header functions group sheet rows into one row per account, date and invoice
' reference with a line count and totals. Detail, nominal and tax-code functions take an invoice
' reference and account reference as positional parameters and fetch the matching rows. Any
' extension other than .xls or .xlsx is logged through WriteLog and yields Nothing, so callers
' must check for Nothing before executing.
Imports Sage.Accounting.Common
Imports Sage.Accounting.Commercials
Imports System.Configuration
Imports Sage.ObjectStore
Imports System.Math
Imports Sage.Accounting
Imports Sage.Accounting.Financials
Imports ZenneTec.clsModule
Imports System.Data.SqlClient
Imports System.Data.OleDb
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Global Variables"


#End Region

#Region "Database Connections"

#Region "Purchase Credits Excel Data Connection"

    ''' <summary>
    ''' Returns a command that, when executed, yields one row per distinct AccountRef, Date and
    ''' InvRef in the PurchaseCredits sheet. The caller owns the open connection, reachable through
    ''' the command's Connection property, and has to close it after reading.
    ''' </summary>
    Protected Function ExcelPCHeaderConnection() As System.Data.OleDb.OleDbCommand
        'Open the Excel Sheet
        Dim ExcelPCHeaderPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        ' The extension is upper-cased before comparing, so a path ending in .xls, .Xls or .XLS
        ' takes the first branch. A path such as Book1.xlsm matches neither branch and falls
        ' through to the logged error. If the Excel_File_Path key is absent, AppSettings returns
        ' Nothing and ToString throws before any extension check.
        Dim ExcelPCHeaderFileExtension As String = System.IO.Path.GetExtension(ExcelPCHeaderPath).ToUpper()

        ' .xls workbooks are opened with the Excel 8.0 property of the ACE provider. IMEX=1 makes
        ' the driver read columns holding mixed data as text, so a reference column with both
        ' numbers and letters comes back as strings instead of partly null.
        If ExcelPCHeaderFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelPCHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPCHeaderPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelPCHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelPCHeaderConString)
            ' The connection is opened here and never closed in this function. It travels with the
            ' returned command, so every call leaves one open connection on the workbook until the
            ' caller disposes of it.
            ExcelPCHeaderConnectionString.Open()

            Dim PCHeaderSQLStatement As String = "SELECT AccountRef, Date, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot FROM [PurchaseCredits$] GROUP BY AccountRef, Date, InvRef"
            Dim ExcelPCHeaderSQLCommand As OleDbCommand = New OleDbCommand(PCHeaderSQLStatement, ExcelPCHeaderConnectionString)

            Return ExcelPCHeaderSQLCommand


        ElseIf ExcelPCHeaderFileExtension = ".XLSX" Then
            ' The .xlsx branch differs from the .xls branch only in the Excel 12.0 property. The
            ' query text is identical, so any change to the SQL must be made in both branches to
            ' keep the two file types returning the same columns.
            Dim ExcelPCHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPCHeaderPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelPCHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelPCHeaderConString)
            ExcelPCHeaderConnectionString.Open()

            Dim PCHeaderSQLStatement As String = "SELECT AccountRef, Date, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot FROM [PurchaseCredits$] GROUP BY AccountRef, Date, InvRef"
            Dim ExcelPCHeaderSQLCommand As OleDbCommand = New OleDbCommand(PCHeaderSQLStatement, ExcelPCHeaderConnectionString)

            Return ExcelPCHeaderSQLCommand

        Else
            ' An unsupported extension is written to the log as an ERROR under the PurchaseCredits
            ' category, and no connection is opened. Because the function returns Nothing, the
            ' caller's next use of the command fails unless it tests for Nothing first.
            WriteLog("This File Version is not Supported : " & ExcelPCHeaderPath & "", "Yes", "PurchaseCredits", "ERROR", "", "")
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Returns a command for the summary row of one credit note, selected by the InvRef and
    ''' AccountRef values that the header command returns as columns. Like the header command, it
    ''' hands back an open connection that the caller must close.
    ''' </summary>
    Protected Function ExcelPCDetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelPCDetailPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelPCDetailFileExtension As String = System.IO.Path.GetExtension(ExcelPCDetailPath).ToUpper()


        If ExcelPCDetailFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelPCDetailConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPCDetailPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelPCDetailConnectionString As OleDbConnection = New OleDbConnection(ExcelPCDetailConString)
            ExcelPCDetailConnectionString.Open()

            ' Uses the same grouping as the header query, restricted to one invoice reference and
            ' account. max(ExtRef) and max(TaxCode) pick the highest text value when lines
            ' disagree, so lines coded T0 and T1 report T1 only. If the pair appears on two dates,
            ' the command returns two rows rather than one.
            Dim PCDetailSQLStatement As String = "SELECT AccountRef, Date, InvRef, max(ExtRef) as ExtRef, count(AccountRef) as Lines, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [PurchaseCredits$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef"
            Dim ExcelPCDetailSQLCommand As OleDbCommand = New OleDbCommand(PCDetailSQLStatement, ExcelPCDetailConnectionString)
            ' OLE DB binds ? placeholders by position and ignores the parameter names, so InvRef
            ' must be added before AccountRef to match the order in the WHERE clause. A Nothing
            ' argument becomes an empty string, and cells read as null never satisfy the equality,
            ' so such a call returns no rows for blank cells.
            ExcelPCDetailSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelPCDetailSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelPCDetailSQLCommand


        ElseIf ExcelPCDetailFileExtension = ".XLSX" Then
            Dim ExcelPCDetailConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPCDetailPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelPCDetailConnectionString As OleDbConnection = New OleDbConnection(ExcelPCDetailConString)
            ' This branch opens the same workbook as the .xls branch above, only in Excel 12.0
            ' mode, and leaves the connection open in the same way.
            ExcelPCDetailConnectionString.Open()

            Dim PCDetailSQLStatement As String = "SELECT AccountRef, Date, InvRef, max(ExtRef) as ExtRef, count(AccountRef) as Lines, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [PurchaseCredits$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef"
            Dim ExcelPCDetailSQLCommand As OleDbCommand = New OleDbCommand(PCDetailSQLStatement, ExcelPCDetailConnectionString)
            ' The parameter order here must mirror the .xls branch. Swapping the two lines would
            ' silently filter InvRef by the account value, and the reverse, returning no rows
            ' instead of an error.
            ExcelPCDetailSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelPCDetailSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelPCDetailSQLCommand

        Else
            ' No command is built for an unsupported extension. The caller receives Nothing, and
            ' the log entry carries the full configured path so the wrong file can be identified.
            WriteLog("This File Version is not Supported : " & ExcelPCDetailPath & "", "Yes", "PurchaseCredits", "ERROR", "", "")
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Returns every column of every sheet line for one credit note and account, without grouping,
    ''' so each worksheet row comes back as its own record rather than as a total.
    ''' </summary>
    Protected Function ExcelPCNominalConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelPCNominalPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelPCNominalFileExtension As String = System.IO.Path.GetExtension(ExcelPCNominalPath).ToUpper()

        If ExcelPCNominalFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelPCNominalConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPCNominalPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelPCNominalConnectionString As OleDbConnection = New OleDbConnection(ExcelPCNominalConString)
            ExcelPCNominalConnectionString.Open()

            ' SELECT * returns whatever columns the sheet's header row defines. Callers read
            ' columns by name, so a renamed heading in the workbook shows up only when the caller
            ' asks for that column, not here.
            Dim PCNominalSQLStatement As String = "SELECT * FROM [PurchaseCredits$] WHERE InvRef = ?  and AccountRef = ?"
            Dim ExcelPCNominalSQLCommand As OleDbCommand = New OleDbCommand(PCNominalSQLStatement, ExcelPCNominalConnectionString)
            ' The values are bound positionally in WHERE-clause order, InvRef then AccountRef. The
            ' If operator substitutes an empty string so AddWithValue never receives Nothing.
            ExcelPCNominalSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelPCNominalSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelPCNominalSQLCommand

        ElseIf ExcelPCNominalFileExtension = ".XLSX" Then
            Dim ExcelPCNominalConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPCNominalPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelPCNominalConnectionString As OleDbConnection = New OleDbConnection(ExcelPCNominalConString)
            ExcelPCNominalConnectionString.Open()

            ' This is the same ungrouped per-line query as the .xls branch. Three sheet lines for
            ' one credit note return three records here, against one record from the detail
            ' command.
            Dim PCNominalSQLStatement As String = "SELECT * FROM [PurchaseCredits$] WHERE InvRef = ?  and AccountRef = ?"
            Dim ExcelPCNominalSQLCommand As OleDbCommand = New OleDbCommand(PCNominalSQLStatement, ExcelPCNominalConnectionString)
            ExcelPCNominalSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelPCNominalSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelPCNominalSQLCommand

        Else
            ' An unsupported file type is logged under PurchaseCredits and answered with Nothing,
            ' matching the other purchase-credit readers.
            WriteLog("This File Version is not Supported : " & ExcelPCNominalPath & "", "Yes", "PurchaseCredits", "ERROR", "", "")
            Return Nothing


        End If
    End Function

#End Region

#Region "Purchase Invoices Excel Data Connection"

    ''' <summary>
    ''' Builds the header command for the PurchaseInvoices sheet. It works exactly like the
    ''' purchase-credit header, but over a different worksheet, and returns the command with its
    ''' connection already open.
    ''' </summary>
    Protected Function ExcelPIHeaderConnection() As System.Data.OleDb.OleDbCommand
        'Open the Excel Sheet
        Dim ExcelPIHeaderPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        ' The decision rests only on the text after the last dot. A path with no extension yields
        ' an empty string, matches neither branch and is logged as unsupported.
        Dim ExcelPIHeaderFileExtension As String = System.IO.Path.GetExtension(ExcelPIHeaderPath).ToUpper()

        If ExcelPIHeaderFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelPIHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPIHeaderPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelPIHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelPIHeaderConString)
            ' Opening here means a missing or locked workbook raises an exception from this
            ' function before any command is returned, rather than later at execution.
            ExcelPIHeaderConnectionString.Open()

            Dim PIHeaderSQLStatement As String = "SELECT AccountRef, Date, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot FROM [PurchaseInvoices$] GROUP BY AccountRef, Date, InvRef"
            Dim ExcelPIHeaderSQLCommand As OleDbCommand = New OleDbCommand(PIHeaderSQLStatement, ExcelPIHeaderConnectionString)

            Return ExcelPIHeaderSQLCommand

        ElseIf ExcelPIHeaderFileExtension = ".XLSX" Then
            Dim ExcelPIHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPIHeaderPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelPIHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelPIHeaderConString)
            ExcelPIHeaderConnectionString.Open()

            ' The query is identical to the .xls branch, so the result columns are the same
            ' whichever workbook format is configured.
            Dim PIHeaderSQLStatement As String = "SELECT AccountRef, Date, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot FROM [PurchaseInvoices$] GROUP BY AccountRef, Date, InvRef"
            Dim ExcelPIHeaderSQLCommand As OleDbCommand = New OleDbCommand(PIHeaderSQLStatement, ExcelPIHeaderConnectionString)

            Return ExcelPIHeaderSQLCommand

        Else
            ' Logs under the PurchaseInvoices category and returns Nothing for any extension other
            ' than the two handled.
            WriteLog("This File Version is not Supported : " & ExcelPIHeaderPath & "", "Yes", "PurchaseInvoices", "ERROR", "", "")
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Returns a summary row for one purchase invoice identified by invoice reference and account
    ''' reference. It adds ExtRef and TaxCode to the totals the header gives, each taken as the
    ''' maximum across the invoice's lines.
    ''' </summary>
    Protected Function ExcelPIDetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelPIDetailPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelPIDetailFileExtension As String = System.IO.Path.GetExtension(ExcelPIDetailPath).ToUpper()

        If ExcelPIDetailFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelPIDetailConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPIDetailPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelPIDetailConnectionString As OleDbConnection = New OleDbConnection(ExcelPIDetailConString)
            ExcelPIDetailConnectionString.Open()

            ' Because Date stays in the GROUP BY, an InvRef and AccountRef pair spread over two
            ' dates returns two rows. A caller reading only the first row would see the totals of
            ' only one date.
            Dim PIDetailSQLStatement As String = "SELECT AccountRef, Date, InvRef, max(ExtRef) as ExtRef, count(AccountRef) as Lines, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [PurchaseInvoices$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef"
            Dim ExcelPIDetailSQLCommand As OleDbCommand = New OleDbCommand(PIDetailSQLStatement, ExcelPIDetailConnectionString)
            ' The names given here are labels only; binding follows the order of the ? marks. Null
            ' arguments are turned into empty strings before binding.
            ExcelPIDetailSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelPIDetailSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelPIDetailSQLCommand

        ElseIf ExcelPIDetailFileExtension = ".XLSX" Then
            Dim ExcelPIDetailConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPIDetailPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelPIDetailConnectionString As OleDbConnection = New OleDbConnection(ExcelPIDetailConString)
            ExcelPIDetailConnectionString.Open()

            ' This is the same filtered and grouped query as the .xls branch, against the same
            ' sheet.
            Dim PIDetailSQLStatement As String = "SELECT AccountRef, Date, InvRef, max(ExtRef) as ExtRef, count(AccountRef) as Lines, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [PurchaseInvoices$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef"
            Dim ExcelPIDetailSQLCommand As OleDbCommand = New OleDbCommand(PIDetailSQLStatement, ExcelPIDetailConnectionString)
            ExcelPIDetailSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelPIDetailSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelPIDetailSQLCommand

        Else
            ' An unsupported extension produces a PurchaseInvoices error entry and a Nothing
            ' result.
            WriteLog("This File Version is not Supported : " & ExcelPIDetailPath & "", "Yes", "PurchaseInvoices", "ERROR", "", "")
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Returns all sheet lines, with all columns, for one purchase invoice and account. It returns
    ''' one record per worksheet row, in whatever order the driver reads them, since no ORDER BY is
    ''' given.
    ''' </summary>
    Protected Function ExcelPINominalConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelPINominalPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelPINominalFileExtension As String = System.IO.Path.GetExtension(ExcelPINominalPath).ToUpper()

        If ExcelPINominalFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelPINominalConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPINominalPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelPINominalConnectionString As OleDbConnection = New OleDbConnection(ExcelPINominalConString)
            ExcelPINominalConnectionString.Open()

            ' No grouping is applied, so duplicated lines in the sheet come back as duplicated
            ' records, and their values are not combined.
            Dim PINominalSQLStatement As String = "SELECT * FROM [PurchaseInvoices$] WHERE InvRef = ?  and AccountRef = ?"
            Dim ExcelPINominalSQLCommand As OleDbCommand = New OleDbCommand(PINominalSQLStatement, ExcelPINominalConnectionString)
            ' InvRef is bound first and AccountRef second to match the two placeholders in order.
            ExcelPINominalSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelPINominalSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelPINominalSQLCommand


        ElseIf ExcelPINominalFileExtension = ".XLSX" Then
            Dim ExcelPINominalConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelPINominalPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelPINominalConnectionString As OleDbConnection = New OleDbConnection(ExcelPINominalConString)
            ExcelPINominalConnectionString.Open()

            ' This is the same per-line query as the .xls branch, so both formats expose the
            ' sheet's full column set.
            Dim PINominalSQLStatement As String = "SELECT * FROM [PurchaseInvoices$] WHERE InvRef = ?  and AccountRef = ?"
            Dim ExcelPINominalSQLCommand As OleDbCommand = New OleDbCommand(PINominalSQLStatement, ExcelPINominalConnectionString)
            ExcelPINominalSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelPINominalSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelPINominalSQLCommand

        Else
            ' The PurchaseInvoices category is logged and no command is returned.
            WriteLog("This File Version is not Supported : " & ExcelPINominalPath & "", "Yes", "PurchaseInvoices", "ERROR", "", "")
            Return Nothing

        End If
    End Function

#End Region

#Region "Sales Invoices Excel Data Connection"

    ''' <summary>
    ''' Builds the header command for the SalesInvoices sheet. It returns the same grouped totals as
    ''' the purchase headers plus a due date, with the connection left open for the caller.
    ''' </summary>
    Protected Function ExcelSIHeaderConnection() As System.Data.OleDb.OleDbCommand
        'Open the Excel Sheet
        Dim ExcelSIHeaderPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSIHeaderFileExtension As String = System.IO.Path.GetExtension(ExcelSIHeaderPath).ToUpper()

        If ExcelSIHeaderFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            ' IMEX=1 also affects DueDate. If that column mixes dates and text, it is read as
            ' text, and the Max below then compares text rather than dates.
            Dim ExcelSIHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSIHeaderPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSIHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelSIHeaderConString)
            ExcelSIHeaderConnectionString.Open()

            ' DueDate is not in the GROUP BY, so it must be aggregated. Max keeps the highest
            ' value among the invoice's lines, which for a date column is the latest; lines due on
            ' the 10th and the 20th of one month report the 20th.
            Dim SIHeaderSQLStatement As String = "SELECT AccountRef, Date, Max(DueDate) as DueDate, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot FROM [SalesInvoices$] GROUP BY AccountRef, Date, InvRef"
            Dim ExcelSIHeaderSQLCommand As OleDbCommand = New OleDbCommand(SIHeaderSQLStatement, ExcelSIHeaderConnectionString)

            Return ExcelSIHeaderSQLCommand

        ElseIf ExcelSIHeaderFileExtension = ".XLSX" Then
            Dim ExcelSIHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSIHeaderPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSIHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelSIHeaderConString)
            ExcelSIHeaderConnectionString.Open()

            ' The same due-date aggregation is applied in the .xlsx branch, so the result shape
            ' does not depend on the file format.
            Dim SIHeaderSQLStatement As String = "SELECT AccountRef, Date, Max(DueDate) as DueDate, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot FROM [SalesInvoices$] GROUP BY AccountRef, Date, InvRef"
            Dim ExcelSIHeaderSQLCommand As OleDbCommand = New OleDbCommand(SIHeaderSQLStatement, ExcelSIHeaderConnectionString)

            Return ExcelSIHeaderSQLCommand

        Else
            ' Logs under the SalesInvoices category and returns Nothing for an unsupported
            ' workbook type.
            WriteLog("This File Version is not Supported : " & ExcelSIHeaderPath & "", "Yes", "SalesInvoices", "ERROR", "", "")
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Returns one grouped summary row for a sales invoice, selected by invoice reference and
    ''' account reference. It carries ExtRef and TaxCode as maximums over the lines, plus a line
    ''' count and summed Value and VATAmount.
    ''' </summary>
    Protected Function ExcelSIDetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelSIDetailPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSIDetailFileExtension As String = System.IO.Path.GetExtension(ExcelSIDetailPath).ToUpper()

        If ExcelSIDetailFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelSIDetailConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSIDetailPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSIDetailConnectionString As OleDbConnection = New OleDbConnection(ExcelSIDetailConString)
            ExcelSIDetailConnectionString.Open()

            ' max(TaxCode) hides mixed codes: an invoice with T1 and T0 lines reports T1 with the
            ' combined totals. ExcelSITaxCodeConnection is the reader that keeps the codes apart.
            Dim SIDetailSQLStatement As String = "SELECT AccountRef, Date, InvRef, max(ExtRef) as ExtRef, count(AccountRef) as Lines, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [SalesInvoices$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef"
            Dim ExcelSIDetailSQLCommand As OleDbCommand = New OleDbCommand(SIDetailSQLStatement, ExcelSIDetailConnectionString)
            ' The parameters are bound positionally in WHERE order, and Nothing is mapped to an
            ' empty string.
            ExcelSIDetailSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSIDetailSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSIDetailSQLCommand

        ElseIf ExcelSIDetailFileExtension = ".XLSX" Then
            Dim ExcelSIDetailConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSIDetailPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSIDetailConnectionString As OleDbConnection = New OleDbConnection(ExcelSIDetailConString)
            ExcelSIDetailConnectionString.Open()

            ' The query is identical to the .xls branch, so both formats return the same eight
            ' columns.
            Dim SIDetailSQLStatement As String = "SELECT AccountRef, Date, InvRef, max(ExtRef) as ExtRef, count(AccountRef) as Lines, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [SalesInvoices$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef"
            Dim ExcelSIDetailSQLCommand As OleDbCommand = New OleDbCommand(SIDetailSQLStatement, ExcelSIDetailConnectionString)
            ExcelSIDetailSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSIDetailSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSIDetailSQLCommand

        Else
            ' Logs a SalesInvoices error and returns Nothing, so no connection is left open for
            ' this path.
            WriteLog("This File Version is not Supported : " & ExcelSIDetailPath & "", "Yes", "SalesInvoices", "ERROR", "", "")
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns every column of every line of one sales invoice and account, with no totals. Each
    ''' worksheet row becomes one record.
    ''' </summary>
    Protected Function ExcelSINominalConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelSINominalPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSINominalFileExtension As String = System.IO.Path.GetExtension(ExcelSINominalPath).ToUpper()

        If ExcelSINominalFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelSINominalConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSINominalPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSINominalConnectionString As OleDbConnection = New OleDbConnection(ExcelSINominalConString)
            ExcelSINominalConnectionString.Open()

            ' SELECT * passes through any extra columns the sheet has, so callers can read
            ' per-line fields that the grouped queries drop.
            Dim SINominalSQLStatement As String = "SELECT * FROM [SalesInvoices$] WHERE InvRef = ?  and AccountRef = ?"
            Dim ExcelSINominalSQLCommand As OleDbCommand = New OleDbCommand(SINominalSQLStatement, ExcelSINominalConnectionString)
            ExcelSINominalSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSINominalSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSINominalSQLCommand


        ElseIf ExcelSINominalFileExtension = ".XLSX" Then
            Dim ExcelSINominalConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSINominalPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSINominalConnectionString As OleDbConnection = New OleDbConnection(ExcelSINominalConString)
            ExcelSINominalConnectionString.Open()

            Dim SINominalSQLStatement As String = "SELECT * FROM [SalesInvoices$] WHERE InvRef = ?  and AccountRef = ?"
            Dim ExcelSINominalSQLCommand As OleDbCommand = New OleDbCommand(SINominalSQLStatement, ExcelSINominalConnectionString)
            ' The binding order is InvRef then AccountRef, matching the placeholders, just as in
            ' the .xls branch.
            ExcelSINominalSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSINominalSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSINominalSQLCommand

        Else
            ' An unsupported file is logged as a SalesInvoices error and answered with Nothing.
            WriteLog("This File Version is not Supported : " & ExcelSINominalPath & "", "Yes", "SalesInvoices", "ERROR", "", "")
            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' Returns one sales invoice's lines summed separately for each tax code, instead of the single
    ''' total that the detail command gives. The caller closes the connection carried by the
    ''' returned command.
    ''' </summary>
    Protected Function ExcelSITaxCodeConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelSITaxCodePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSITaxCodeFileExtension As String = System.IO.Path.GetExtension(ExcelSITaxCodePath).ToUpper()

        If ExcelSITaxCodeFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelSITaxCodeConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSITaxCodePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSITaxCodeConnectionString As OleDbConnection = New OleDbConnection(ExcelSITaxCodeConString)
            ExcelSITaxCodeConnectionString.Open()

            ' TaxCode is part of the GROUP BY, so max(TaxCode) simply returns the group's own
            ' code. Lines T1 100/20, T1 50/10 and T0 30/0 give two rows: T1 with Value 150 and
            ' VATAmount 30, and T0 with 30 and 0. Unlike the detail query, no line count is
            ' returned.
            Dim SITaxCodeSQLStatement As String = "SELECT AccountRef, Date, InvRef, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [SalesInvoices$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef, TaxCode"
            Dim ExcelSITaxCodeSQLCommand As OleDbCommand = New OleDbCommand(SITaxCodeSQLStatement, ExcelSITaxCodeConnectionString)
            ' Two placeholders are bound in order. A Nothing reference becomes an empty string and
            ' so matches no null cells.
            ExcelSITaxCodeSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSITaxCodeSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSITaxCodeSQLCommand


        ElseIf ExcelSITaxCodeFileExtension = ".XLSX" Then
            Dim ExcelSITaxCodeConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSITaxCodePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSITaxCodeConnectionString As OleDbConnection = New OleDbConnection(ExcelSITaxCodeConString)
            ExcelSITaxCodeConnectionString.Open()

            ' The per-tax-code grouping is the same in the .xlsx branch. The number of rows
            ' returned equals the number of distinct codes on the invoice, further split by date
            ' if the invoice spans dates.
            Dim SITaxCodeSQLStatement As String = "SELECT AccountRef, Date, InvRef, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [SalesInvoices$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef, TaxCode"
            Dim ExcelSITaxCodeSQLCommand As OleDbCommand = New OleDbCommand(SITaxCodeSQLStatement, ExcelSITaxCodeConnectionString)
            ExcelSITaxCodeSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSITaxCodeSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSITaxCodeSQLCommand

        Else
            ' Logs under SalesInvoices and returns Nothing when the workbook type is not handled.
            WriteLog("This File Version is not Supported : " & ExcelSITaxCodePath & "", "Yes", "SalesInvoices", "ERROR", "", "")
            Return Nothing

        End If


    End Function

#End Region

#Region "Sales Receipts Excel Data Connection"

    ''' <summary>
    ''' Returns every row of the SalesReceipts sheet, unfiltered and ungrouped. It gives one receipt
    ''' per row with its Reference, SecondRef, Value, BankCode and InvoiceRef, and the connection is
    ''' left open for the caller.
    ''' </summary>
    Protected Function ExcelSRHeaderConnection() As System.Data.OleDb.OleDbCommand
        'Open the Excel Sheet
        Dim ExcelSRHeaderPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSRHeaderFileExtension As String = System.IO.Path.GetExtension(ExcelSRHeaderPath).ToUpper()

        If ExcelSRHeaderFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelSRHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSRHeaderPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSRHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelSRHeaderConString)
            ExcelSRHeaderConnectionString.Open()

            ' With no WHERE clause and no grouping, two rows with the same Reference stay as two
            ' records. The column list is fixed, so a sheet missing one of these headings makes
            ' the later execute fail rather than this function.
            Dim SRHeaderSQLStatement As String = "SELECT AccountRef, Date, Reference, SecondRef, Value, BankCode, InvoiceRef FROM [SalesReceipts$]"
            Dim ExcelSRHeaderSQLCommand As OleDbCommand = New OleDbCommand(SRHeaderSQLStatement, ExcelSRHeaderConnectionString)

            Return ExcelSRHeaderSQLCommand

        ElseIf ExcelSRHeaderFileExtension = ".XLSX" Then
            Dim ExcelSRHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSRHeaderPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSRHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelSRHeaderConString)
            ExcelSRHeaderConnectionString.Open()

            ' The .xlsx branch runs the same fixed-column query as the .xls branch.
            Dim SRHeaderSQLStatement As String = "SELECT AccountRef, Date, Reference, SecondRef, Value, BankCode, InvoiceRef FROM [SalesReceipts$]"
            Dim ExcelSRHeaderSQLCommand As OleDbCommand = New OleDbCommand(SRHeaderSQLStatement, ExcelSRHeaderConnectionString)

            Return ExcelSRHeaderSQLCommand

        Else
            ' Logs under the SalesReceipts category and returns Nothing for an unsupported
            ' extension.
            WriteLog("This File Version is not Supported : " & ExcelSRHeaderPath & "", "Yes", "SalesReceipts", "ERROR", "", "")
            Return Nothing

        End If

    End Function


    ''' <summary>
    ''' Reads the SalesPayments sheet with the same fixed columns as the receipts reader: one record
    ''' per row, no filtering, and an open connection returned inside the command.
    ''' </summary>
    Protected Function ExcelSPHeaderConnection() As System.Data.OleDb.OleDbCommand
        'Open the Excel Sheet
        Dim ExcelSPHeaderPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSPHeaderFileExtension As String = System.IO.Path.GetExtension(ExcelSPHeaderPath).ToUpper()

        If ExcelSPHeaderFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelSPHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSPHeaderPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSPHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelSPHeaderConString)
            ExcelSPHeaderConnectionString.Open()

            ' Value is read per row without summing, so two payment rows for one InvoiceRef come
            ' back separately and any combining is left to the caller.
            Dim SPHeaderSQLStatement As String = "SELECT AccountRef, Date, Reference, SecondRef, Value, BankCode, InvoiceRef FROM [SalesPayments$]"
            Dim ExcelSPHeaderSQLCommand As OleDbCommand = New OleDbCommand(SPHeaderSQLStatement, ExcelSPHeaderConnectionString)

            Return ExcelSPHeaderSQLCommand

        ElseIf ExcelSPHeaderFileExtension = ".XLSX" Then
            Dim ExcelSPHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSPHeaderPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSPHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelSPHeaderConString)
            ExcelSPHeaderConnectionString.Open()

            ' The query is the same as the .xls branch, against the SalesPayments sheet.
            Dim SPHeaderSQLStatement As String = "SELECT AccountRef, Date, Reference, SecondRef, Value, BankCode, InvoiceRef FROM [SalesPayments$]"
            Dim ExcelSPHeaderSQLCommand As OleDbCommand = New OleDbCommand(SPHeaderSQLStatement, ExcelSPHeaderConnectionString)

            Return ExcelSPHeaderSQLCommand

        Else
            ' An unsupported file is logged as an ERROR under the category Sales, and Nothing is
            ' returned.
            WriteLog("This File Version is not Supported : " & ExcelSPHeaderPath & "", "Yes", "Sales", "ERROR", "", "")
            Return Nothing

        End If

    End Function

#End Region

#Region "Sales Credits Excel Data Connection"

    ''' <summary>
    ''' Builds the header command for the SalesCredits sheet. It groups by account, date and
    ''' reference, adds a maximum DueDate, line count and totals, and returns the command with its
    ''' connection open.
    ''' </summary>
    Protected Function ExcelSCHeaderConnection() As System.Data.OleDb.OleDbCommand
        'Open the Excel Sheet
        Dim ExcelSCHeaderPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSCHeaderFileExtension As String = System.IO.Path.GetExtension(ExcelSCHeaderPath).ToUpper()

        If ExcelSCHeaderFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelSCHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSCHeaderPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSCHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelSCHeaderConString)
            ExcelSCHeaderConnectionString.Open()

            Dim SCHeaderSQLStatement As String = "SELECT AccountRef, Date, Max(DueDate) as DueDate, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot FROM [SalesCredits$] GROUP BY AccountRef, Date, InvRef"
            Dim ExcelSCHeaderSQLCommand As OleDbCommand = New OleDbCommand(SCHeaderSQLStatement, ExcelSCHeaderConnectionString)

            Return ExcelSCHeaderSQLCommand

        ElseIf ExcelSCHeaderFileExtension = ".XLSX" Then
            Dim ExcelSCHeaderConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSCHeaderPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSCHeaderConnectionString As OleDbConnection = New OleDbConnection(ExcelSCHeaderConString)
            ExcelSCHeaderConnectionString.Open()

            ' The query is identical to the .xls branch, so header rows look the same for either
            ' workbook format.
            Dim SCHeaderSQLStatement As String = "SELECT AccountRef, Date, Max(DueDate) as DueDate, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot FROM [SalesCredits$] GROUP BY AccountRef, Date, InvRef"
            Dim ExcelSCHeaderSQLCommand As OleDbCommand = New OleDbCommand(SCHeaderSQLStatement, ExcelSCHeaderConnectionString)

            Return ExcelSCHeaderSQLCommand

        Else
            ' Logs a SalesCredits error and returns Nothing for any other extension.
            WriteLog("This File Version is not Supported : " & ExcelSCHeaderPath & "", "Yes", "SalesCredits", "ERROR", "", "")
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Returns a grouped summary row for one sales credit, selected by invoice reference and
    ''' account reference, with ExtRef and TaxCode taken as maximums over its lines.
    ''' </summary>
    Protected Function ExcelSCDetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelSCDetailPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSCDetailFileExtension As String = System.IO.Path.GetExtension(ExcelSCDetailPath).ToUpper()

        If ExcelSCDetailFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelSCDetailConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSCDetailPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSCDetailConnectionString As OleDbConnection = New OleDbConnection(ExcelSCDetailConString)
            ExcelSCDetailConnectionString.Open()

            ' Grouping by Date means one credit reference spanning two dates yields two rows, each
            ' with its own Lines, Value and VATAmount.
            Dim SCDetailSQLStatement As String = "SELECT AccountRef, Date, InvRef, max(ExtRef) as ExtRef, count(AccountRef) as Lines, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [SalesCredits$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef"
            Dim ExcelSCDetailSQLCommand As OleDbCommand = New OleDbCommand(SCDetailSQLStatement, ExcelSCDetailConnectionString)
            ' InvRef is bound before AccountRef to match the placeholder order. Null arguments
            ' become empty strings.
            ExcelSCDetailSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSCDetailSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSCDetailSQLCommand

        ElseIf ExcelSCDetailFileExtension = ".XLSX" Then
            Dim ExcelSCDetailConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSCDetailPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSCDetailConnectionString As OleDbConnection = New OleDbConnection(ExcelSCDetailConString)
            ExcelSCDetailConnectionString.Open()

            ' This is the same query as the .xls branch, filtered by the same two parameters.
            Dim SCDetailSQLStatement As String = "SELECT AccountRef, Date, InvRef, max(ExtRef) as ExtRef, count(AccountRef) as Lines, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [SalesCredits$] WHERE InvRef = ?  and AccountRef = ? GROUP BY AccountRef, Date, InvRef"
            Dim ExcelSCDetailSQLCommand As OleDbCommand = New OleDbCommand(SCDetailSQLStatement, ExcelSCDetailConnectionString)
            ExcelSCDetailSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSCDetailSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSCDetailSQLCommand

        Else
            ' Logs under SalesCredits and returns Nothing when the file type is not handled.
            WriteLog("This File Version is not Supported : " & ExcelSCDetailPath & "", "Yes", "SalesCredits", "ERROR", "", "")
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns all columns of every line of one sales credit and account, ungrouped, with the
    ''' connection left open for the caller to close.
    ''' </summary>
    Protected Function ExcelSCNominalConnection(ByVal InvRef As String, ByVal AccountRef As String) As System.Data.OleDb.OleDbCommand

        Dim ExcelSCNominalPath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString())
        Dim ExcelSCNominalFileExtension As String = System.IO.Path.GetExtension(ExcelSCNominalPath).ToUpper()


        If ExcelSCNominalFileExtension = ".XLS" Then ' Excel 97-2003 File Extension XLS
            Dim ExcelSCNominalConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSCNominalPath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim ExcelSCNominalConnectionString As OleDbConnection = New OleDbConnection(ExcelSCNominalConString)
            ExcelSCNominalConnectionString.Open()

            ' Each worksheet row is returned as its own record, so totals must be computed by the
            ' caller or taken from the detail command.
            Dim SCNominalSQLStatement As String = "SELECT * FROM [SalesCredits$] WHERE InvRef = ?  and AccountRef = ?"
            Dim ExcelSCNominalSQLCommand As OleDbCommand = New OleDbCommand(SCNominalSQLStatement, ExcelSCNominalConnectionString)
            ExcelSCNominalSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSCNominalSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSCNominalSQLCommand

        ElseIf ExcelSCNominalFileExtension = ".XLSX" Then
            Dim ExcelSCNominalConString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ExcelSCNominalPath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim ExcelSCNominalConnectionString As OleDbConnection = New OleDbConnection(ExcelSCNominalConString)
            ExcelSCNominalConnectionString.Open()

            Dim SCNominalSQLStatement As String = "SELECT * FROM [SalesCredits$] WHERE InvRef = ?  and AccountRef = ?"
            Dim ExcelSCNominalSQLCommand As OleDbCommand = New OleDbCommand(SCNominalSQLStatement, ExcelSCNominalConnectionString)
            ' The positional binding order is InvRef then AccountRef, the same as the .xls branch
            ' above.
            ExcelSCNominalSQLCommand.Parameters.AddWithValue("@InvRef", If(InvRef, ""))
            ExcelSCNominalSQLCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))

            Return ExcelSCNominalSQLCommand

        Else
            ' An unsupported extension is logged as a SalesCredits error and answered with
            ' Nothing, as in every other reader in this file.
            WriteLog("This File Version is not Supported : " & ExcelSCNominalPath & "", "Yes", "SalesCredits", "ERROR", "", "")
            Return Nothing

        End If
    End Function

#End Region

#End Region

End Class
