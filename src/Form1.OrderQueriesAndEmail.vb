' Builds OleDbCommands that read sales credits, bills of materials, sales orders, purchase orders,
' sales order returns, product invoices and product credits from worksheets of one Excel workbook,
' and sends email using SMTP settings from configuration. Each header function groups sheet rows
' into one row per document. Each matching detail function takes the InvRef and AccountRef values
' that appear in a header row (or a Reference, for bills of materials) and selects that document's
' lines. Every Excel function opens its own connection and returns it inside the command, so the
' caller must close it, and each one logs an unsupported extension and returns Nothing. The email
' routine reports failures to txtMessage and the log instead of throwing.
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Net.Mail

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Excel Functions"

    ''' <summary>
    ''' Returns one row per tax code for a single sales credit. Value and VATAmount are summed
    ''' within each code, for example rows coded T1 worth 10 and 20 plus a T0 row worth 5 give two
    ''' rows, 30 under T1 and 5 under T0.
    ''' </summary>
    Protected Function ExcelSCTaxCodeConnection(ByVal InvRef As String, ByVal AccountRef As String) As OleDbCommand

        ' No Try surrounds this, so a missing Excel_File_Path key makes .ToString throw a
        ' NullReferenceException before any branch runs; Trim drops spaces typed around the
        ' configured path.
        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        ' Upper-casing makes the test case-insensitive, so "Orders.xlsx" gives ".XLSX"; a path
        ' with no extension gives "" and falls through to the Else branch.
        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            ' The ACE 12.0 provider reads both formats, with "Excel 8.0" naming the older binary
            ' workbook; IMEX=1 asks the driver to read mixed-type columns as text.
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            ' The connection is opened here and never closed in this method, so ownership passes
            ' with the returned command; if the file is missing, locked or the provider is absent,
            ' Open throws to the caller.
            xlsConnection.Open()

            ' TaxCode is a grouping key, so max(TaxCode) just returns the group's own code, and
            ' rows of one credit that differ in Date also come back as separate rows.
            Dim sel As String = "SELECT AccountRef, Date, InvRef, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [SalesCredits$]" &
            " WHERE InvRef = '" & Replace(InvRef, "'", "''") & "' " &
            " and AccountRef = '" & Replace(AccountRef, "'", "''") & "'" &
            " GROUP BY AccountRef, Date, InvRef, TaxCode"

            ' The caller reaches the open connection through the command's Connection property and
            ' is responsible for closing it after reading.
            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()

            ' Single quotes in the keys are doubled, so O'Neil becomes 'O''Neil' in the literal.
            ' This method uses Replace, while the other detail queries go through DoubleChar; both
            ' touch quotes only.
            Dim sel As String = "SELECT AccountRef, Date, InvRef, sum(Value) as [Value], sum(VATAmount) as VATAmount, max(TaxCode) as TaxCode FROM [SalesCredits$]" &
            " WHERE InvRef = '" & Replace(InvRef, "'", "''") & "' " &
            " and AccountRef = '" & Replace(AccountRef, "'", "''") & "'" &
            " GROUP BY AccountRef, Date, InvRef, TaxCode"

            Return New OleDbCommand(sel, xlsxConnection)

        Else
            ' Only .XLS and .XLSX are handled; any other extension is logged and Nothing is
            ' returned, so callers must check for Nothing before executing.
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "SalesInvoices", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns one row per distinct Reference on the BOMs sheet; first(Description) takes the
    ''' description from the first row read for that Reference, so differing descriptions on later
    ''' rows are ignored.
    ''' </summary>
    Protected Function ExcelBOMHeaderConnection() As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()
            Dim sel As String = "SELECT Reference, first(Description) as Description FROM [BOMs$] GROUP BY Reference"
            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()
            Dim sel As String = "SELECT Reference, first(Description) as Description FROM [BOMs$] GROUP BY Reference"
            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "BOMs", "ERROR", "", "")

            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Returns every component row for one BOM Reference without grouping, so a CompCode listed
    ''' twice comes back as two rows with their own Qty and Operation.
    ''' </summary>
    Protected Function ExcelBOMDetailConnection(ByVal Reference As String) As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()

            ' Both conditions compare the same column with the same quoted value, so the filter
            ' works as a single equality on Reference.
            Dim sel As String = "SELECT Reference, CompCode, Qty, Operation FROM [BOMs$]" &
            " WHERE Reference = '" & Replace(Reference, "'", "''") & "' " &
            " and Reference = '" & Replace(Reference, "'", "''") & "'"
            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()

            Dim sel As String = "SELECT Reference, CompCode, Qty, Operation FROM [BOMs$]" &
            " WHERE Reference = '" & Replace(Reference, "'", "''") & "' " &
            " and Reference = '" & Replace(Reference, "'", "''") & "'"

            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "BOMs", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns one header row per sales order, keyed on AccountRef, Date, CustOrderNo and InvRef;
    ''' Lines counts the sheet rows in each group that have a non-empty AccountRef.
    ''' </summary>
    Protected Function ExcelSOHeaderConnection() As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()
            ' Non-key fields are taken with max, so when rows of one order disagree the largest
            ' value wins; an order whose rows carry DelName "A Ltd" and "B Ltd" gets "B Ltd", and
            ' three rows give Lines = 3.
            Dim sel As String = "SELECT AccountRef, Date, max(DateRequested) as DateRequested, max(DatePromised) as DatePromised, max(OrderDiscountPercentage) as OrderDiscount, CustOrderNo, InvRef, count(AccountRef) as Lines, max(DefaultSupplyWH) as DefaultSupplyWH, max(DelName) as DelName, max(DelAdd1) as DelAdd1, max(DelAdd2) as DelAdd2, max(DelAdd3) as DelAdd3, max(DelAdd4) as DelAdd4, max(DelPostCode) as DelPostCode, max(DelCountryCode) as DelCountryCode, max(DelTaxCode) as DelTaxCode, max(DelPhoneNo) as DelPhoneNo FROM [SalesOrders$] GROUP BY AccountRef, Date, CustOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()
            Dim sel As String = "SELECT AccountRef, Date, max(DateRequested) as DateRequested, max(DatePromised) as DatePromised, max(OrderDiscountPercentage) as OrderDiscount, CustOrderNo, InvRef, count(AccountRef) as Lines, max(DefaultSupplyWH) as DefaultSupplyWH, max(DelName) as DelName, max(DelAdd1) as DelAdd1, max(DelAdd2) as DelAdd2, max(DelAdd3) as DelAdd3, max(DelAdd4) as DelAdd4, max(DelPostCode) as DelPostCode, max(DelCountryCode) as DelCountryCode, max(DelTaxCode) as DelTaxCode, max(DelPhoneNo) as DelPhoneNo FROM [SalesOrders$] GROUP BY AccountRef, Date, CustOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "SalesOrders", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' SELECT * returns every sheet column, so callers read values by column name and any sheet
    ''' column rename reaches them directly.
    ''' </summary>
    Protected Function ExcelSODetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()

            ' Only InvRef and AccountRef are matched, so rows the header query splits by Date or
            ' CustOrderNo are all returned for each of those headers.
            Dim sel As String = "SELECT * FROM [SalesOrders$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "' " &
            " and AccountRef = '" & DoubleChar(AccountRef) & "' "

            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()

            Dim sel As String = "SELECT * FROM [SalesOrders$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "' " &
            " and AccountRef = '" & DoubleChar(AccountRef) & "' "

            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "SalesOrders", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Purchase headers group on SuppOrderNo instead of CustOrderNo and carry no requested or
    ''' promised dates, discount or phone number; the other delivery fields are again taken with
    ''' max.
    ''' </summary>
    Protected Function ExcelPOHeaderConnection() As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()
            ' Lines counts the rows in each group with a non-empty AccountRef, so an order spread
            ' over four sheet rows gives Lines = 4.
            Dim sel As String = "SELECT AccountRef, Date, SuppOrderNo, InvRef, count(AccountRef) as Lines, max(DelName) as DelName, max(DelAdd1) as DelAdd1, max(DelAdd2) as DelAdd2, max(DelAdd3) as DelAdd3, max(DelAdd4) as DelAdd4, max(DelPostCode) as DelPostCode, max(DelCountryCode) as DelCountryCode, max(DelTaxCode) as DelTaxCode FROM [PurchaseOrders$] GROUP BY AccountRef, Date, SuppOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()
            Dim sel As String = "SELECT AccountRef, Date, SuppOrderNo, InvRef, count(AccountRef) as Lines, max(DelName) as DelName, max(DelAdd1) as DelAdd1, max(DelAdd2) as DelAdd2, max(DelAdd3) as DelAdd3, max(DelAdd4) as DelAdd4, max(DelPostCode) as DelPostCode, max(DelCountryCode) as DelCountryCode, max(DelTaxCode) as DelTaxCode FROM [PurchaseOrders$] GROUP BY AccountRef, Date, SuppOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "SalesOrders", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns all PurchaseOrders rows for one order: InvRef is embedded as a quoted literal after
    ''' DoubleChar, while AccountRef is sent as a parameter value.
    ''' </summary>
    Protected Function ExcelPODetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()

            ' The filter is on InvRef and AccountRef, as in the sales detail queries, so rows sharing
            ' an InvRef under two AccountRefs go to their own headers. AccountRef is bound to the ?.
            Dim sel As String = "SELECT * FROM [PurchaseOrders$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "'"
            sel &= " and AccountRef = ?"


            ' OleDb binds parameters by position, not by name, so the "@AccountRef" label is
            ' ignored and the value fills the single ? in the order it was added.
            Dim xlsCommand As New OleDbCommand(sel, xlsConnection)
            ' If(AccountRef, "") turns a Nothing key into an empty string, so the parameter always
            ' carries a value and the query compares AccountRef with ''.
            xlsCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))
            Return xlsCommand

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()

            Dim sel As String = "SELECT * FROM [PurchaseOrders$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "'"
            sel &= " and AccountRef = ?"

            Dim xlsxCommand As New OleDbCommand(sel, xlsxConnection)
            xlsxCommand.Parameters.AddWithValue("@AccountRef", If(AccountRef, ""))
            Return xlsxCommand

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "SalesOrders", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    Protected Function ExcelSORetHeaderConnection() As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()
            ' Return-address fields come from the Ret columns rather than the Del columns used by
            ' the other order headers, each taken with max across the return's rows.
            Dim sel As String = "SELECT AccountRef, Date, max(DateRequested) as DateRequested, max(DatePromised) as DatePromised, max(OrderDiscountPercentage) as OrderDiscount, CustOrderNo, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot, max(RetName) as RetName, max(RetAdd1) as RetAdd1, max(RetAdd2) as RetAdd2, max(RetAdd3) as RetAdd3, max(RetAdd4) as RetAdd4, max(RetPostCode) as RetPostCode, max(RetCountryCode) as RetCountryCode, max(RetTaxCode) as RetTaxCode FROM [SalesOrderReturns$] GROUP BY AccountRef, Date, CustOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()
            Dim sel As String = "SELECT AccountRef, Date, max(DateRequested) as DateRequested, max(DatePromised) as DatePromised, max(OrderDiscountPercentage) as OrderDiscount, CustOrderNo, InvRef, count(AccountRef) as Lines, sum(Value) as NetTot, sum(VATAmount) as VATTot, max(RetName) as RetName, max(RetAdd1) as RetAdd1, max(RetAdd2) as RetAdd2, max(RetAdd3) as RetAdd3, max(RetAdd4) as RetAdd4, max(RetPostCode) as RetPostCode, max(RetCountryCode) as RetCountryCode, max(RetTaxCode) as RetTaxCode FROM [SalesOrderReturns$] GROUP BY AccountRef, Date, CustOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "SOReturns", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns all SalesOrderReturns rows matching the InvRef and AccountRef of one return header,
    ''' ungrouped, with every sheet column.
    ''' </summary>
    Protected Function ExcelSORetDetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()

            Dim sel As String = "SELECT * FROM [SalesOrderReturns$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "' " &
            " and AccountRef = '" & DoubleChar(AccountRef) & "' "

            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()

            Dim sel As String = "SELECT * FROM [SalesOrderReturns$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "' " &
            " and AccountRef = '" & DoubleChar(AccountRef) & "' "

            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "SOReturns", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Invoice headers come from ProductInvoices with the same grouping keys and aggregates as
    ''' sales order headers, minus DelPhoneNo.
    ''' </summary>
    Protected Function ExcelInvHeaderConnection() As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()
            Dim sel As String = "SELECT AccountRef, Date, max(DateRequested) as DateRequested, max(DatePromised) as DatePromised, max(OrderDiscountPercentage) as OrderDiscount, CustOrderNo, InvRef, count(AccountRef) as Lines, max(DelName) as DelName, max(DelAdd1) as DelAdd1, max(DelAdd2) as DelAdd2, max(DelAdd3) as DelAdd3, max(DelAdd4) as DelAdd4, max(DelPostCode) as DelPostCode, max(DelCountryCode) as DelCountryCode, max(DelTaxCode) as DelTaxCode FROM [ProductInvoices$] GROUP BY AccountRef, Date, CustOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()
            Dim sel As String = "SELECT AccountRef, Date, max(DateRequested) as DateRequested, max(DatePromised) as DatePromised, max(OrderDiscountPercentage) as OrderDiscount, CustOrderNo, InvRef, count(AccountRef) as Lines, max(DelName) as DelName, max(DelAdd1) as DelAdd1, max(DelAdd2) as DelAdd2, max(DelAdd3) as DelAdd3, max(DelAdd4) as DelAdd4, max(DelPostCode) as DelPostCode, max(DelCountryCode) as DelCountryCode, max(DelTaxCode) as DelTaxCode FROM [ProductInvoices$] GROUP BY AccountRef, Date, CustOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "Invoices", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns all ProductInvoices rows for one InvRef and AccountRef pair, one row per invoice
    ''' line, with every sheet column.
    ''' </summary>
    Protected Function ExcelInvDetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()

            Dim sel As String = "SELECT * FROM [ProductInvoices$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "' " &
            " and AccountRef = '" & DoubleChar(AccountRef) & "' "

            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()

            Dim sel As String = "SELECT * FROM [ProductInvoices$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "' " &
            " and AccountRef = '" & DoubleChar(AccountRef) & "' "

            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "Invoices", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Credit note headers have the same columns and grouping as invoice headers but read
    ''' ProductCredits, so both result sets can be read by the same column names.
    ''' </summary>
    Protected Function ExcelCRNHeaderConnection() As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()
            Dim sel As String = "SELECT AccountRef, Date, max(DateRequested) as DateRequested, max(DatePromised) as DatePromised, max(OrderDiscountPercentage) as OrderDiscount, CustOrderNo, InvRef, count(AccountRef) as Lines, max(DelName) as DelName, max(DelAdd1) as DelAdd1, max(DelAdd2) as DelAdd2, max(DelAdd3) as DelAdd3, max(DelAdd4) as DelAdd4, max(DelPostCode) as DelPostCode, max(DelCountryCode) as DelCountryCode, max(DelTaxCode) as DelTaxCode FROM [ProductCredits$] GROUP BY AccountRef, Date, CustOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()
            Dim sel As String = "SELECT AccountRef, Date, max(DateRequested) as DateRequested, max(DatePromised) as DatePromised, max(OrderDiscountPercentage) as OrderDiscount, CustOrderNo, InvRef, count(AccountRef) as Lines, max(DelName) as DelName, max(DelAdd1) as DelAdd1, max(DelAdd2) as DelAdd2, max(DelAdd3) as DelAdd3, max(DelAdd4) as DelAdd4, max(DelPostCode) as DelPostCode, max(DelCountryCode) as DelCountryCode, max(DelTaxCode) as DelTaxCode FROM [ProductCredits$] GROUP BY AccountRef, Date, CustOrderNo, InvRef"
            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "CreditNotes", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns all ProductCredits rows for one InvRef and AccountRef pair, one row per credit line,
    ''' with every sheet column.
    ''' </summary>
    Protected Function ExcelCRNDetailConnection(ByVal InvRef As String, ByVal AccountRef As String) As OleDbCommand

        Dim filePath As String = Trim(ConfigurationManager.AppSettings("Excel_File_Path").ToString)

        Dim extension As String = IO.Path.GetExtension(filePath).ToUpper

        If extension = ".XLS" Then
            Dim xlsConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 8.0;IMEX=1'"
            Dim xlsConnection = New OleDbConnection(xlsConnectionString)
            xlsConnection.Open()

            Dim sel As String = "SELECT * FROM [ProductCredits$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "' " &
            " and AccountRef = '" & DoubleChar(AccountRef) & "' "

            Return New OleDbCommand(sel, xlsConnection)

        ElseIf extension = ".XLSX" Then
            Dim xlsxConnectionString As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & filePath &
                ";Extended Properties='Excel 12.0;IMEX=1'"
            Dim xlsxConnection = New OleDbConnection(xlsxConnectionString)
            xlsxConnection.Open()

            Dim sel As String = "SELECT * FROM [ProductCredits$]" &
            " WHERE InvRef = '" & DoubleChar(InvRef) & "' " &
            " and AccountRef = '" & DoubleChar(AccountRef) & "' "

            Return New OleDbCommand(sel, xlsxConnection)

        Else
            WriteLog("This File Version is not Supported : " & filePath & "", "Yes", "CreditNotes", "ERROR", "", "")

            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' This returns the input with every ' doubled, for embedding inside the quoted literals of
    ''' the queries above; * and ? are plain characters in an = comparison and stay as they are.
    ''' Example: O'Neil*1 becomes O''Neil*1. An empty or Nothing
    ''' input skips the loop and returns Nothing, which &amp; concatenation treats as an empty
    ''' string, so the WHERE compares against ''.
    ''' </summary>
    Public Function DoubleChar(ByVal sqlStr As String) As String
        ' The counter and the result accumulator start uninitialised; varDouChar begins as
        ' Nothing, which string concatenation treats as "".
        Dim i As Integer
        Dim str As String
        Dim varDouChar As String

        ' Len of Nothing is 0, so a Nothing input skips the loop just like an empty one.
        For i = 1 To Len(sqlStr)
            ' Mid is 1-based and takes one character at position i, so the loop walks the input
            ' left to right once.
            str = Mid(sqlStr, i, 1)
            If str = "'" Then
                ' A quote is appended twice, so the input it's followed by becomes ab''c for
                ' a'c... wait no: "a'c" becomes "a''c", which the provider reads back as a'c
                ' inside the literal.
                varDouChar = varDouChar + str + str
            Else
                varDouChar = varDouChar & str
            End If
        Next
        ' Assigning to the function name sets the return value, which is Nothing when the loop
        ' never ran.
        DoubleChar = varDouChar
    End Function

#End Region

    ''' <summary>
    ''' Sends the fixed body "Test email" through SendEmail, so the configured mail settings can be
    ''' tried from the form.
    ''' </summary>
    Private Sub btnTestEmail_Click(sender As Object, e As EventArgs) Handles btnTestEmail.Click

        SendEmail("Test email")
    End Sub

    ''' <summary>
    ''' Sends one plain message with a fixed subject to either the address entered in the program or
    ''' the configured default; errors are shown and logged, never thrown.
    ''' </summary>
    Private Sub SendEmailOld(ByVal BodyText As String)
        ' The parameterless SmtpClient picks up any system.net mailSettings from the config file;
        ' the Port and Host set below override those values.
        Dim SmtpServer As New SmtpClient()
        Dim Message As New MailMessage()
        ' The implicit string-to-Integer conversion of SMTP_Port sits inside the Try, so a
        ' non-numeric port setting ends in the Catch rather than escaping.
        Try

            'Reading information from the App.Config file
            SmtpServer.Port = ConfigurationManager.AppSettings("SMTP_Port")
            SmtpServer.Host = ConfigurationManager.AppSettings("SMTP_Host")

            ' MailAddress throws on a missing, empty or malformed SMTP_From_Address, which the
            ' Catch then logs.
            Message.From = New MailAddress(ConfigurationManager.AppSettings("SMTP_From_Address"))

            'Overriding the To Email Address if they have put an email address into the program
            If EmailAddressProvided = "" Or EmailAddressProvided Is Nothing Then
                ' Add with a string accepts a comma-separated list, so SMTP_To_Address can name
                ' several recipients.
                Message.To.Add(ConfigurationManager.AppSettings("SMTP_To_Address"))
            Else
                Message.To.Add(EmailAddressProvided)
            End If

            ' The body is plain text, since IsBodyHtml is left at its default of False.
            Message.Subject = "EMail from E2S"
            Message.Body = BodyText

            ' Send is synchronous, so the caller waits until the server accepts the message or the
            ' call fails.
            SmtpServer.Send(Message)

        Catch ex As Exception
            ' The exception is not rethrown, so the caller cannot tell a failed send from a
            ' successful one except by this message and the log.
            txtMessage.Text = "Error sending email - check log for details"
            WriteLog("Error sending email " & ex.ToString, "Yes", "System", "ERROR", "", "")
        Finally
            ' The Finally runs whether or not the send succeeded, releasing the message and the
            ' SMTP connection in every case.
            Message.Dispose()
            SmtpServer.Dispose()
        End Try
    End Sub

End Class
