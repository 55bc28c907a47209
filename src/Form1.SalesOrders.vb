' Reads sales order header rows and their detail rows through OLE DB commands built by other form
' methods, and turns each usable header into a Sage SOP order that is saved, filled with lines,
' confirmed and posted. Each header row is checked for its required fields, the customer is
' fetched and a header is saved. That order's detail rows are then walked, and each row becomes a
' stock line or a carriage charge, or the whole order is cancelled. Orders whose lines were all
' accepted are confirmed and posted. Every problem is written through WriteLog and added to one
' error total, which is reported in txtMessage at the end. Allowable warnings are registered on
' each header and line before it is changed, and line warnings are removed in a Finally.
Imports QlmLicenseLib
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.DateTime
Imports Sage.Accounting
Imports Sage.Accounting.BankModule
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.Common
Imports Sage.Accounting.CurrencyModule
Imports Sage.Accounting.Database
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Exceptions.Common
Imports Sage.Accounting.Exceptions.Commercials
Imports Sage.Accounting.Exceptions.Financials
Imports Sage.Accounting.Financials
Imports Sage.Accounting.GeneralLedger
Imports Sage.Accounting.NominalCodeFactory
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.POP
Imports Sage.Accounting.PriceBook
Imports Sage.Accounting.Products
Imports Sage.Accounting.ProjectAccounting
Imports Sage.Accounting.SOP
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Stock.Views
Imports Sage.Accounting.TaxModule
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.VatManagement
Imports System.IO
Imports System.Configuration
Imports Sage.Accounting.Application
Imports Sage.Accounting.PersistentObjectFactory
Imports Sage.Accounting.PersistentObject
Imports Microsoft.Office.Interop
Imports System.Threading.Thread

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes no arguments and returns nothing. The result shows only as WriteLog entries,
    ''' txtMessage text and the orders created in Sage. Failures inside one order are handled in the
    ''' header loop and add to intError. An exception that escapes that handling goes to the outer
    ''' Catch, which ends the run for all remaining header rows and reports a general error message
    ''' in place of the error count.
    ''' </summary>
    Public Sub UploadSalesOrdersToSage()
        Dim strInvRef, strAccountRef, strNomCode, strCostCentre, strDept As String
        Dim strWH, strDelName, strDelAdd1, strDelAdd2, strDelAdd3, strDelAdd4, strDelPostCode, strDelCountryCode, strDelPhoneNo, strDefaultSupplyWH As String
        Dim strCustOrderNo, strPickingListComment, strDespatchNoteComment As String
        Dim strAnalysis1, strAnalysis2, strAnalysis3, strAnalysis4, strAnalysis5, strAnalysis6, strAnalysis7, strAnalysis8, strAnalysis9, strAnalysis10 As String
        Dim strAnalysis11, strAnalysis12, strAnalysis13, strAnalysis14, strAnalysis15 As String
        Dim strAnalysis16, strAnalysis17, strAnalysis18, strAnalysis19, strAnalysis20 As String
        ' intDelTaxCode holds 999 when the sheet gives no delivery tax code. intTaxRateCode keeps
        ' the customer's default tax code for that fallback. intError and intLineCount count
        ' across the whole run, not per order.
        Dim intDelTaxCode, intTaxRateCode, intError, intLineCount As Integer

        Dim dblOrderDiscount As Double
        ' blnHasData gates each header row, blnOK the customer setup, and blnLinesOK whether the
        ' detail query could be read. blnNomOK decides whether a line gets the sheet's nominal
        ' code, and blnCorrectLines whether the order may be confirmed and posted.
        Dim blnHasData, blnOK, blnLinesOK, blnNomOK, blnCorrectLines As Boolean
        Dim dtmDocDate, dtmRequestedDate, dtmPromisedDate As Date

        ' Rebuilt for each detail row from its NomCode, CostCentre and Dept, and attached to the
        ' line only when the lookup found a matching nominal code.
        Dim objNominalSpecification As NominalSpecification
        Dim objSOP As New SOPOrders
        Dim objSOPDetail As New SOPOrderReturnLines
        Dim objSOPLine As New SOPOrderReturnLine
        ' objStockItems is created once and is the collection searched by product code for every
        ' detail row of every order. objStockItem is overwritten for each row and set to Nothing
        ' when the lookup throws.
        Dim objStockItem As StockItem = New StockItem
        Dim objStockItems As StockItems = New StockItems

        ' These three flags are passed unchanged to Confirm and Post for every order in the run.
        Dim blnCommitBeforePost As Boolean = True
        Dim blnUpdateCustomerOrderHeader As Boolean = True
        Dim blnUpdateStock As Boolean = True

        ' Declared outside the header loop and reassigned by each order's detail query, then
        ' closed once that order's row loop has finished.
        Dim OleReader As OleDbDataReader
        Try
            WriteLog("Starting Loading Sales Orders To Sage", "No", "SalesOrders", "INFO", "", "")

            ' Both counters start at zero on each call, so the closing summary reflects this run
            ' only.
            intError = 0
            intLineCount = 0

            '==========================
            ' Import SO Headers
            '==========================
            ' get headers could be multiple headers in here

            Dim STDSOPHeaderSQLCommand As OleDbCommand = ExcelSOHeaderConnection()

            ' The header reader stays open while every order is built and posted, and is read
            ' forward only, one header row per pass.
            Dim SOHeaderReader As OleDbDataReader = STDSOPHeaderSQLCommand.ExecuteReader

            ' With no header rows the loop is skipped and the run ends with the no-error summary.
            If SOHeaderReader.HasRows Then
                While SOHeaderReader.Read

                    ' Reset for each row and cleared by a missing InvRef, AccountRef or Date, so a
                    ' bad row does not affect the rows after it.
                    blnHasData = True

                    '------ Header Fields----------

                    If SOHeaderReader.Item("InvRef") Is System.DBNull.Value Then
                        blnHasData = False
                    Else
                        strInvRef = SOHeaderReader.Item("InvRef")
                    End If

                    If SOHeaderReader.Item("CustOrderNo") Is System.DBNull.Value Then
                        ' Each optional header text field becomes an empty string when its cell is
                        ' null. The delivery address step treats all six name and address fields
                        ' being empty as a request to use the invoice address.
                        strCustOrderNo = ""
                    Else
                        strCustOrderNo = SOHeaderReader.Item("CustOrderNo")
                    End If

                    If SOHeaderReader.Item("DelName") Is System.DBNull.Value Then
                        strDelName = ""
                    Else
                        strDelName = SOHeaderReader.Item("DelName")
                    End If

                    If SOHeaderReader.Item("DelAdd1") Is System.DBNull.Value Then
                        strDelAdd1 = ""
                    Else
                        strDelAdd1 = SOHeaderReader.Item("DelAdd1")
                    End If

                    If SOHeaderReader.Item("DelAdd2") Is System.DBNull.Value Then
                        strDelAdd2 = ""
                    Else
                        strDelAdd2 = SOHeaderReader.Item("DelAdd2")
                    End If

                    If SOHeaderReader.Item("DelAdd3") Is System.DBNull.Value Then
                        strDelAdd3 = ""
                    Else
                        strDelAdd3 = SOHeaderReader.Item("DelAdd3")
                    End If

                    If SOHeaderReader.Item("DelAdd4") Is System.DBNull.Value Then
                        strDelAdd4 = ""
                    Else
                        strDelAdd4 = SOHeaderReader.Item("DelAdd4")
                    End If

                    If SOHeaderReader.Item("DelPostCode") Is System.DBNull.Value Then
                        strDelPostCode = ""
                    Else
                        strDelPostCode = SOHeaderReader.Item("DelPostCode")
                    End If

                    If SOHeaderReader.Item("DelCountryCode") Is System.DBNull.Value Then
                        strDelCountryCode = ""
                    Else
                        strDelCountryCode = SOHeaderReader.Item("DelCountryCode")
                    End If

                    ' 999 marks a missing delivery tax code. The delivery address step checks for
                    ' it and falls back to the customer's default tax code. A non-null cell that
                    ' cannot convert to Integer throws outside any inner Try and ends the whole
                    ' run in the outer Catch.
                    If SOHeaderReader.Item("DelTaxCode") Is System.DBNull.Value Then
                        intDelTaxCode = 999
                    Else
                        intDelTaxCode = SOHeaderReader.Item("DelTaxCode")
                    End If

                    If SOHeaderReader.Item("DelPhoneNo") Is System.DBNull.Value Then
                        strDelPhoneNo = ""
                    Else
                        strDelPhoneNo = SOHeaderReader.Item("DelPhoneNo")
                    End If

                    ' An empty value is still used as the warehouse name filter below. If nothing
                    ' matches, only an INFO entry is logged.
                    If SOHeaderReader.Item("DefaultSupplyWH") Is System.DBNull.Value Then
                        strDefaultSupplyWH = ""
                    Else
                        strDefaultSupplyWH = SOHeaderReader.Item("DefaultSupplyWH")
                    End If

                    ' ToString on DBNull gives an empty string, so the second test does not throw
                    ' even though Or evaluates both sides. A null or blank AccountRef makes the
                    ' row unusable.
                    If SOHeaderReader.Item("AccountRef") Is System.DBNull.Value Or SOHeaderReader.Item("AccountRef").ToString = "" Then
                        blnHasData = False
                    End If

                    If SOHeaderReader.Item("Date") Is System.DBNull.Value Then
                        blnHasData = False
                    End If

                    ' these 3 dates should ne sorted previously with false entries removed
                    If SOHeaderReader.Item("Date") Is System.DBNull.Value Then
                        dtmDocDate = Date.Today
                    Else
                        ' A Date cell that is present but does not convert to a Date falls back to
                        ' today, so such a row is still processed, using today's date.
                        Try
                            dtmDocDate = SOHeaderReader.Item("Date")
                        Catch ex As Exception
                            dtmDocDate = Date.Today
                        End Try
                    End If
                    ' Each later date falls back to the one before it. A missing or unconvertible
                    ' DateRequested becomes the document date, and a missing or unconvertible
                    ' DatePromised becomes the requested date. With only Date filled, all three
                    ' dates on the order are equal.
                    If SOHeaderReader.Item("DateRequested") Is System.DBNull.Value Then
                        dtmRequestedDate = dtmDocDate
                    Else
                        Try
                            dtmRequestedDate = SOHeaderReader.Item("DateRequested")
                        Catch ex As Exception
                            dtmRequestedDate = dtmDocDate
                        End Try

                    End If

                    If SOHeaderReader.Item("DatePromised") Is System.DBNull.Value Then
                        dtmPromisedDate = dtmRequestedDate
                    Else
                        Try
                            dtmPromisedDate = SOHeaderReader.Item("DatePromised")
                        Catch ex As Exception
                            dtmPromisedDate = dtmRequestedDate
                        End Try

                    End If

                    ' OrderDiscount is 0 when the cell is empty or cannot convert to Double. It is
                    ' later written to the header's document discount.
                    If SOHeaderReader.Item("OrderDiscount") Is System.DBNull.Value Then
                        dblOrderDiscount = 0

                    Else
                        Try
                            dblOrderDiscount = SOHeaderReader.Item("OrderDiscount")
                        Catch ex As Exception
                            dblOrderDiscount = 0
                        End Try
                    End If

                    ' Rows missing InvRef, AccountRef or Date are skipped, logged and counted
                    ' as an error.
                    If blnHasData Then
                        ' LoadLimit caps how many valid headers are attempted in one run. If the
                        ' limit were 5, the sixth and later valid header rows would be passed over
                        ' with no log entry and no error count.
                        If intLineCount < LoadLimit Then
                            '------- should only be done on new transaction ??

                            strInvRef = Microsoft.VisualBasic.Left(Convert.ToString(SOHeaderReader.Item("InvRef")), 30)
                            ' AccountRef is known to be non-empty here. The InvRef used from this
                            ' point is the text form of the cell cut to 30 characters. A
                            ' 35-character reference is therefore logged, used as the document
                            ' number and passed to the detail query as its first 30 characters.
                            strAccountRef = SOHeaderReader.Item("AccountRef")

                            '-- setup new header for SO ------
                            Dim objSOPledger As SOPLedger = SOPLedger.CreateNew
                            ' A new ledger and header are made for each order. The ledger supplies
                            ' the numbering setting read below and the RecordCancelledOrdLines
                            ' setting passed when each line is posted.
                            Dim objSOPHeader As New SOPOrder
                            objSOPHeader.EntryType = SOPOrderEntryTypeEnum.SOPEntryTypeStandard

                            '------ lookup customer  -------
                            Dim objCustomer As Customer = CustomerFactory.Factory.Fetch(strAccountRef)

                            '---- ignore (allow) some warnings
                            AllowableWarnings.Add(objSOPHeader, GetType(Ex21190Exception))  '  2190 Trying to send order to an OnHold customer in SO transaction
                            AllowableWarnings.Add(objSOPHeader, GetType(CustomerHasExceededCreditLimitException)) '   2113 - - customer has exceeded credit limit
                            AllowableWarnings.Add(objSOPHeader, GetType(Ex20301Exception))             '   2301 - delivery date is before order date (most likely in past) for SO
                            ' The warnings are registered on this header object before the
                            ' customer and dates are assigned. They are removed again only after a
                            ' successful Confirm and Post.
                            AllowableWarnings.Add(objSOPHeader, GetType(DeliveryDateIsEarlierThanOrderDateException))
                            AllowableWarnings.Add(objSOPHeader, GetType(DeliveryDateIsInThePastException))

                            ' A customer that cannot be fetched is counted as an error, and the
                            ' order is skipped before any header is saved.
                            If Not objCustomer Is Nothing Then
                                Try 'test if customer ok

                                    ' The customer's default tax code is read before anything else
                                    ' on the header. The delivery address later reuses it when
                                    ' DelTaxCode was missing.
                                    intTaxRateCode = objCustomer.DefaultTaxCode.Code

                                    'will throw an exeception if customer is put on hold

                                    objSOPHeader.Customer = objCustomer


                                    ' With automatic order numbering off, the sheet's InvRef
                                    ' becomes the document number. With it on, the number comes
                                    ' from TemporaryDocumentNumberManager, and InvRef is used only
                                    ' in logs and to select the detail rows.
                                    If objSOPledger.Setting.AutoGenOrderReturnNos = False Then
                                        objSOPHeader.DocumentNo = strInvRef
                                    Else
                                        ' get next ref number from sage
                                        objSOPHeader.DocumentNo = TemporaryDocumentNumberManager.GetNextTemporaryDocumentNumber
                                    End If

                                    objSOPHeader.DocumentDate = dtmDocDate
                                    objSOPHeader.RequestedDeliveryDate = dtmRequestedDate
                                    objSOPHeader.PromisedDeliveryDate = dtmPromisedDate
                                    ' The header discount is taken from OrderDiscount, which is 0
                                    ' when the cell was empty or unreadable.
                                    objSOPHeader.DiscountOrSurchargeType = Sage.Accounting.PriceBook.DiscountOrSurchargeTypeEnum.DiscountValue

                                    objSOPHeader.DocumentDiscountPercentValue = dblOrderDiscount
                                    Dim whStocks As StockItemWarehouseViews = New StockItemWarehouseViews
                                    ' The supply warehouse must be a sales-type warehouse, flagged
                                    ' for sales trading, whose name equals DefaultSupplyWH. When
                                    ' several rows match, the first one is used.
                                    whStocks.Query.Filters.Add( _
                                           New Sage.ObjectStore.Filter( _
                                               "WarehouseTypeDbKey", _
                                               Sage.Common.Data.FilterOperator.EqualTo, _
                                               Sage.Accounting.Stock.WarehouseTypeEnum.WarehouseTypeSales))  ' only use sales warehouses in excel

                                    whStocks.Query.Filters.Add(New Sage.ObjectStore.Filter( _
                                                                               "UseForSalesTrading", _
                                                                               True))
                                    whStocks.Query.Filters.Add(New Sage.ObjectStore.Filter( _
                                                "[Warehouse].Name", strDefaultSupplyWH))
                                    whStocks.Find()

                                    ' An unmatched name is only logged at INFO level, and the
                                    ' header warehouse is not set from the sheet. The order still
                                    ' goes ahead.
                                    If whStocks.IsEmpty Then
                                        WriteLog("Supplied Default Supply Warehouse is Invalid - ignored " & strDefaultSupplyWH, "Yes", "SalesOrders", "INFO", "", "")
                                    Else
                                        objSOPHeader.Warehouse = whStocks.First.WarehouseItem.Warehouse
                                    End If

                                    ' The customer's own order number is stored on the header, and
                                    ' an empty string is stored when the cell was null.
                                    objSOPHeader.CustomerDocumentNo = strCustOrderNo


                                    ' blnOK becomes True only after every header assignment above
                                    ' has succeeded. An exception from any of them, not only a
                                    ' hold, lands in the Catch and skips the order.
                                    blnOK = True
                                Catch ex As Exception
                                    ' objCustomer is non-null here, so OnHold can be read to
                                    ' choose between the on-hold message and the general customer
                                    ' message. Either way one error is counted and nothing is
                                    ' saved.
                                    If objCustomer.OnHold Then

                                        WriteLog("On InvRef " & strInvRef & " Customer " & SOHeaderReader.Item("AccountRef") & "  Is On hold, order cannot be processed.", "Yes", "SalesOrders", "Error", strInvRef, "")
                                    Else
                                        WriteLog("On InvRef " & strInvRef & " there Is a problem With Customer " & SOHeaderReader.Item("AccountRef") & ", order cannot be processed.", "Yes", "SalesOrders", "Error", strInvRef, "")
                                    End If
                                    blnOK = False
                                    intError = intError + 1
                                End Try
                            Else
                                intError = intError + 1
                                blnOK = False
                                WriteLog("On InvRef " & strInvRef & " Customer " & SOHeaderReader("AccountRef") & "  does Not exist, order cannot be processed.", "Yes", "SalesOrders", "Error", strInvRef, "")
                            End If

                            ' The header is saved with Update before its detail rows are fetched.
                            ' From here on, each failure path for this order calls Cancel on the
                            ' saved header rather than just dropping the object.
                            If blnOK Then

                                objSOPHeader.Update()
                                Lock(objSOPHeader)

                                'update detail lines in SO -----------------------------------------------------------

                                Dim OleCmd1 As OleDbCommand = ExcelSODetailConnection(strInvRef, strAccountRef)



                                ' The detail command is built from the 30-character InvRef and the
                                ' AccountRef of this header.
                                Try
                                    ' If the detail rows cannot be read, the saved header is
                                    ' cancelled and counted as an error, and gets no lines, no
                                    ' delivery address and no Confirm or Post.
                                    OleReader = OleCmd1.ExecuteReader
                                    blnLinesOK = True
                                Catch ex As Exception
                                    blnLinesOK = False
                                    WriteLog("Sales Order " & strInvRef & " Error getting data from Excel - numeric format ", "Yes", "SalesOrders", "Error", strInvRef, "")
                                    txtMessage.Text = "Sales Order " & strInvRef & " Error getting data from Excel - numeric format"
                                    intError = intError + 1
                                    objSOPHeader.Cancel()
                                End Try


                                If blnLinesOK Then
                                    ' Starts True for each order. An order whose detail query
                                    ' returns no rows keeps it True and goes on to Confirm and
                                    ' Post with no lines, where any exception is caught by the
                                    ' commit Catch.
                                    blnCorrectLines = True

                                    ' Each detail row becomes a stock line or a carriage charge,
                                    ' or it cancels the order. Reading stops at the first row that
                                    ' cancels.
                                    While OleReader.Read

                                        ' A missing TaxCode is tolerated only for a carriage
                                        ' row, matched case-insensitively after trimming. On
                                        ' any other row the order is marked incorrect, counted
                                        ' as an error and cancelled, and its rows are no longer read.
                                        If OleReader("TaxCode") Is System.DBNull.Value Then 'not a good entry
                                            If Trim(Convert.ToString(OleReader("Product"))).ToLower = "carriage" Then
                                                WriteLog("Tax code missing Or does Not exist - ignored, System Default For Carriage used " & OleReader("TaxCode") & "", "No", "SalesOrders", "INFO", strInvRef, "")
                                            Else
                                                WriteLog("Error loading Sales Order Return To Sage - missing TaxCode", "Yes", "SalesOrders", "Error", strInvRef, "")
                                                txtMessage.Text = "Error loading Sales Order Return To Sage - missing TaxCode"
                                                blnCorrectLines = False
                                                intError = intError + 1
                                                objSOPHeader.Cancel()
                                                Exit While
                                            End If
                                        End If

                                        ' Comments are cut to 160 characters and each analysis
                                        ' code to 60. Left leaves shorter text as it is, so a
                                        ' 200-character comment keeps its first 160 and a
                                        ' 20-character one is unchanged.
                                        If OleReader("PickingListComment") Is System.DBNull.Value Then
                                            strPickingListComment = ""
                                        Else
                                            strPickingListComment = Microsoft.VisualBasic.Left(OleReader("PickingListComment"), 160)
                                        End If

                                        If OleReader("DespatchNoteComment") Is System.DBNull.Value Then
                                            strDespatchNoteComment = ""
                                        Else
                                            strDespatchNoteComment = Microsoft.VisualBasic.Left(OleReader("DespatchNoteComment"), 160)
                                        End If

                                        ' Null analysis cells become empty strings. Each of the
                                        ' twenty values is later assigned in its own Try.
                                        If OleReader("Analysis1") Is System.DBNull.Value Then
                                            strAnalysis1 = ""
                                        Else
                                            strAnalysis1 = Microsoft.VisualBasic.Left(OleReader("Analysis1"), 60)
                                        End If

                                        If OleReader("Analysis2") Is System.DBNull.Value Then
                                            strAnalysis2 = ""
                                        Else
                                            strAnalysis2 = Microsoft.VisualBasic.Left(OleReader("Analysis2"), 60)
                                        End If

                                        If OleReader("Analysis3") Is System.DBNull.Value Then
                                            strAnalysis3 = ""
                                        Else
                                            strAnalysis3 = Microsoft.VisualBasic.Left(OleReader("Analysis3"), 60)
                                        End If

                                        If OleReader("Analysis4") Is System.DBNull.Value Then
                                            strAnalysis4 = ""
                                        Else
                                            strAnalysis4 = Microsoft.VisualBasic.Left(OleReader("Analysis4"), 60)
                                        End If

                                        If OleReader("Analysis5") Is System.DBNull.Value Then
                                            strAnalysis5 = ""
                                        Else
                                            strAnalysis5 = Microsoft.VisualBasic.Left(OleReader("Analysis5"), 60)
                                        End If

                                        If OleReader("Analysis6") Is System.DBNull.Value Then
                                            strAnalysis6 = ""
                                        Else
                                            strAnalysis6 = Microsoft.VisualBasic.Left(OleReader("Analysis6"), 60)
                                        End If

                                        If OleReader("Analysis7") Is System.DBNull.Value Then
                                            strAnalysis7 = ""
                                        Else
                                            strAnalysis7 = Microsoft.VisualBasic.Left(OleReader("Analysis7"), 60)
                                        End If

                                        If OleReader("Analysis8") Is System.DBNull.Value Then
                                            strAnalysis8 = ""
                                        Else
                                            strAnalysis8 = Microsoft.VisualBasic.Left(OleReader("Analysis8"), 60)
                                        End If

                                        If OleReader("Analysis9") Is System.DBNull.Value Then
                                            strAnalysis9 = ""
                                        Else
                                            strAnalysis9 = Microsoft.VisualBasic.Left(OleReader("Analysis9"), 60)
                                        End If

                                        If OleReader("Analysis10") Is System.DBNull.Value Then
                                            strAnalysis10 = ""
                                        Else
                                            strAnalysis10 = Microsoft.VisualBasic.Left(OleReader("Analysis10"), 60)
                                        End If

                                        If OleReader("Analysis11") Is System.DBNull.Value Then
                                            strAnalysis11 = ""
                                        Else
                                            strAnalysis11 = Microsoft.VisualBasic.Left(OleReader("Analysis11"), 60)
                                        End If

                                        If OleReader("Analysis12") Is System.DBNull.Value Then
                                            strAnalysis12 = ""
                                        Else
                                            strAnalysis12 = Microsoft.VisualBasic.Left(OleReader("Analysis12"), 60)
                                        End If

                                        If OleReader("Analysis13") Is System.DBNull.Value Then
                                            strAnalysis13 = ""
                                        Else
                                            strAnalysis13 = Microsoft.VisualBasic.Left(OleReader("Analysis13"), 60)
                                        End If

                                        If OleReader("Analysis14") Is System.DBNull.Value Then
                                            strAnalysis14 = ""
                                        Else
                                            strAnalysis14 = Microsoft.VisualBasic.Left(OleReader("Analysis14"), 60)
                                        End If

                                        If OleReader("Analysis15") Is System.DBNull.Value Then
                                            strAnalysis15 = ""
                                        Else
                                            strAnalysis15 = Microsoft.VisualBasic.Left(OleReader("Analysis15"), 60)
                                        End If

                                        If OleReader("Analysis16") Is System.DBNull.Value Then
                                            strAnalysis16 = ""
                                        Else
                                            strAnalysis16 = Microsoft.VisualBasic.Left(OleReader("Analysis16"), 60)
                                        End If

                                        If OleReader("Analysis17") Is System.DBNull.Value Then
                                            strAnalysis17 = ""
                                        Else
                                            strAnalysis17 = Microsoft.VisualBasic.Left(OleReader("Analysis17"), 60)
                                        End If
                                        If OleReader("Analysis18") Is System.DBNull.Value Then
                                            strAnalysis18 = ""
                                        Else
                                            strAnalysis18 = Microsoft.VisualBasic.Left(OleReader("Analysis18"), 60)
                                        End If
                                        If OleReader("Analysis19") Is System.DBNull.Value Then
                                            strAnalysis19 = ""
                                        Else
                                            strAnalysis19 = Microsoft.VisualBasic.Left(OleReader("Analysis19"), 60)
                                        End If

                                        If OleReader("Analysis20") Is System.DBNull.Value Then
                                            strAnalysis20 = ""
                                        Else
                                            strAnalysis20 = Microsoft.VisualBasic.Left(OleReader("Analysis20"), 60)
                                        End If
                                        '----- nom codes and service ticket references -------
                                        If OleReader("NomCode") Is System.DBNull.Value Then
                                            strNomCode = ""
                                        Else
                                            ' The cut happens before the trim, so leading spaces
                                            ' use up the 8 characters. A NomCode of two spaces
                                            ' followed by 4000ABCD keeps 4000AB. CostCentre and
                                            ' Dept follow the same rule.
                                            strNomCode = Trim(Microsoft.VisualBasic.Left(OleReader("NomCode"), 8))
                                        End If

                                        If OleReader("CostCentre") Is System.DBNull.Value Then
                                            strCostCentre = ""
                                        Else
                                            strCostCentre = Trim(Microsoft.VisualBasic.Left(OleReader("CostCentre"), 8))
                                        End If

                                        If OleReader("Dept") Is System.DBNull.Value Then
                                            strDept = ""
                                        Else
                                            strDept = Trim(Microsoft.VisualBasic.Left(OleReader("Dept"), 8))
                                        End If

                                        ' An unknown combination of nominal code, cost centre and
                                        ' department, or one that makes the lookup throw, is only
                                        ' logged and not counted. The line is still loaded,
                                        ' without the sheet's nominal specification.
                                        Try 'check if nom code valid
                                            objNominalSpecification = NominalSpecificationFactory.Factory.CreateNew(strNomCode, strCostCentre, strDept)
                                            If Not NominalCodeFactory.Factory.Fetch(objNominalSpecification) Is Nothing Then
                                                blnNomOK = True
                                            Else
                                                WriteLog("Nominal code supplied does Not exist - ignored (" & strNomCode & "/" & strCostCentre & "/" & strDept & ")", "Yes", "SalesOrders", "Error", strInvRef, "")
                                                blnNomOK = False
                                            End If
                                        Catch
                                            WriteLog("Nominal code supplied does Not exist - ignored (" & strNomCode & "/" & strCostCentre & "/" & strDept & ")", "Yes", "SalesOrders", "Error", strInvRef, "")
                                            blnNomOK = False
                                        End Try

                                        ''------------------------
                                        ' read in stock item here .....
                                        ''------------------------
                                        Try
                                            ' A product code the collection does not hold, or a
                                            ' null Product cell, makes this lookup throw, and the
                                            ' row is then treated as having no stock item. A null
                                            ' Product also fails the carriage test, because
                                            ' Convert.ToString gives an empty string, so it ends
                                            ' in Product not found.
                                            objStockItem = objStockItems.Item(Trim(OleReader("Product")))
                                        Catch ex As Exception
                                            objStockItem = Nothing
                                        End Try

                                        If Not objStockItem Is Nothing Then
                                            ' The warehouse name is read as text, so a null WH
                                            ' becomes an empty name and is used that way in the
                                            ' filter below.
                                            strWH = Trim(Convert.ToString(OleReader("WH")))
                                            ' find the named warehouse which has the product registered in it

                                            Dim stocks As WarehouseStockItemViews = New WarehouseStockItemViews
                                            ' The query keeps only warehouse rows that hold this
                                            ' stock item and whose warehouse name equals WH.
                                            stocks.Query.Filters.Add( _
                                                   New Sage.ObjectStore.Filter( _
                                                       "Item", _
                                                       objStockItem.Item))
                                            stocks.Query.Filters.Add( _
                                                       New Sage.ObjectStore.Filter( _
                                                           "[Warehouse].[Name]", _
                                                           strWH))

                                            stocks.Query.Find()
                                            Dim stockitemwarehouse As WarehouseStockItemView = Nothing

                                            ' The empty loop leaves stockitemwarehouse on the last
                                            ' row found, or Nothing when none matched. With
                                            ' several matches, the last one is used.
                                            For Each stockitemwarehouse In stocks
                                            Next

                                            If Not stockitemwarehouse Is Nothing Then
                                                Dim objSOPDetailNew As New SOPStandardItemLine
                                                ' The line is tied to its order first, so every
                                                ' setting below is made on a line that already
                                                ' belongs to this header.
                                                objSOPDetailNew.SOPOrderReturn = objSOPHeader
                                                Try
                                                    objSOPDetailNew.Item = objStockItem
                                                    If blnNomOK Then
                                                        objSOPDetailNew.NominalSpecification = objNominalSpecification

                                                    End If
                                                    objSOPDetailNew.WarehouseItem = stockitemwarehouse.WarehouseItem

                                                    ' The fulfilment method is reset to the default only
                                                    ' when the user's SOP permission allows overriding
                                                    ' it. Otherwise it is not touched.
                                                    If objSOPHeader.SOPUserPermission.OverrideFulfilmentMethod Then
                                                        objSOPDetailNew.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPFulFilDefault
                                                    End If

                                                    ' The same variable t is reused for each warning
                                                    ' type. Both warnings registered here are removed in
                                                    ' the Finally, whatever happens later in this line.
                                                    Dim t As Type = GetType(Ex21123Exception)

                                                    AllowableWarnings.Add(objSOPDetailNew, t)
                                                    t = GetType(StockItemHoldingInsufficientException)

                                                    AllowableWarnings.Add(objSOPDetailNew, t)

                                                    ' A null or non-numeric Qty makes CDbl throw. That
                                                    ' goes to the line Catch, which cancels the order.
                                                    objSOPDetailNew.LineQuantity = CDbl(OleReader("Qty"))


                                                    ' Without the override permission, the sheet's
                                                    ' UnitPrice, DiscountAmount and TaxCode are not
                                                    ' applied, and only an error is logged. The line is
                                                    ' still added and posted, and this case does not add
                                                    ' to intError.
                                                    If objSOPHeader.SOPUserPermission.OverridePricesDiscounts Then

                                                        t = GetType(Ex20319Exception)
                                                        AllowableWarnings.Add(objSOPDetailNew, t) '   2319 - 	Both Unit Discount Percent And Value are non-zero in SL Item Line

                                                        ' The best price is evaluated for every permitted
                                                        ' line before the sheet price is looked at. It uses
                                                        ' the customer, the stock item, the line quantity
                                                        ' already set and the currency of the customer's
                                                        ' account.
                                                        Dim objBestPricePicker As BestPricePicker = New BestPricePicker
                                                        objBestPricePicker.Customer = objCustomer
                                                        objBestPricePicker.StockItem = objStockItem
                                                        objBestPricePicker.Quantity = objSOPDetailNew.LineQuantity

                                                        ' Both the stock and the trading unit multiples come
                                                        ' from the same stock unit of measure, so the picker
                                                        ' is given equal multiples.
                                                        Dim objPricingUnit As Stock.StockItemUnit = objStockItem.StockUnitOfMeasure.StockItemUnit
                                                        objBestPricePicker.StockUnitMultiple = objPricingUnit.MultipleOfBaseUnit
                                                        objBestPricePicker.PricingUnit = objPricingUnit
                                                        objBestPricePicker.TradingUnitMultiple = objPricingUnit.MultipleOfBaseUnit

                                                        objBestPricePicker.TradingCurrency = objCustomer.CustomerAccount.Currency
                                                        Dim objPriceProfile As PriceProfile = objBestPricePicker.Evaluate

                                                        ' if price on excel sheet then best customer price ignored
                                                        Dim tCode As TaxCode
                                                        Try
                                                            ' Or evaluates both sides, so the = "" test also
                                                            ' runs for a DBNull or numeric cell, where the
                                                            ' comparison can throw. The Catch then repeats the
                                                            ' choice using only the DBNull test. If that also
                                                            ' fails on a price in the sheet, the error is logged
                                                            ' and counted and the order cancelled (an empty cell
                                                            ' has already taken the best price). A price in the
                                                            ' sheet always wins; the best customer price is used
                                                            ' only when the cell is empty.
                                                            If OleReader("UnitPrice") Is System.DBNull.Value Or OleReader("UnitPrice") = "" Then
                                                                objSOPDetailNew.UnitSellingPrice = objPriceProfile.Price
                                                                WriteLine("No UnitPrice provided so best customer price used : " & objPriceProfile.Price.ToString)
                                                            Else
                                                                ' price taken from excel sheet
                                                                objSOPDetailNew.UnitSellingPrice = CDbl(OleReader("UnitPrice"))
                                                            End If

                                                        Catch

                                                            Try
                                                                If OleReader("UnitPrice") Is System.DBNull.Value Then
                                                                    objSOPDetailNew.UnitSellingPrice = objPriceProfile.Price
                                                                    WriteLine("No UnitPrice provided so best customer price used : " & objPriceProfile.Price.ToString)
                                                                Else
                                                                    objSOPDetailNew.UnitSellingPrice = CDbl(OleReader("UnitPrice"))
                                                                End If
                                                            Catch
                                                                ' When the cell that failed is null, nothing is
                                                                ' logged or counted, and the line continues without
                                                                ' a unit price from the sheet or the best price.
                                                                If Not OleReader("UnitPrice") Is System.DBNull.Value Then
                                                                    WriteLog("Sales Order " & strAccountRef & " / " & strInvRef & "  - UnitPrice is not a number " & OleReader("UnitPrice") & " ", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                                    blnCorrectLines = False
                                                                    intError = intError + 1
                                                                    objSOPHeader.Cancel()
                                                                    WriteLog("Order cancelled", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                                    Exit While
                                                                End If
                                                            End Try
                                                        End Try
                                                        t = GetType(Ex20320Exception)
                                                        AllowableWarnings.Add(objSOPDetailNew, t) '   2320 - 	Both Unit Discount Value and Line Discount Value are non-zero in SL Item Line
                                                        Try
                                                            ' Same two-step pattern as the price: the Catch
                                                            ' retries without the = "" test. A zero or empty
                                                            ' DiscountAmount leaves UnitDiscountValue untouched;
                                                            ' one that is not a number cancels the order.
                                                            If Not (OleReader("DiscountAmount") Is System.DBNull.Value Or OleReader("DiscountAmount") = "") Then
                                                                ' The cell is compared with 0 through late-bound
                                                                ' conversion. A text 0 or a numeric 0 leaves the
                                                                ' unit discount unset, while 2.5 sets a unit
                                                                ' discount value of 2.5.
                                                                If OleReader("DiscountAmount") <> 0 Then
                                                                    objSOPDetailNew.UnitDiscountValue = OleReader("DiscountAmount")
                                                                End If
                                                            End If
                                                        Catch
                                                            Try
                                                                If Not OleReader("DiscountAmount") Is System.DBNull.Value Then
                                                                    If OleReader("DiscountAmount") <> 0 Then
                                                                        objSOPDetailNew.UnitDiscountValue = OleReader("DiscountAmount")
                                                                    End If
                                                                End If
                                                            Catch
                                                                WriteLog("Sales Order " & strAccountRef & " / " & strInvRef & "  - DiscountAmount is not a number " & OleReader("DiscountAmount") & " ", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                                blnCorrectLines = False
                                                                intError = intError + 1
                                                                objSOPHeader.Cancel()
                                                                WriteLog("Order cancelled", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                                Exit While
                                                            End Try

                                                        End Try

                                                        ' TaxCode must be an integer code. An unknown code,
                                                        ' or none on a carriage row, leaves the line's tax
                                                        ' code as it was.
                                                        If Not OleReader("TaxCode") Is System.DBNull.Value Then
                                                            ' CInt on text that is not a number throws into the
                                                            ' line Catch, which cancels the order. Fractional
                                                            ' text is rounded by CInt before the code is looked
                                                            ' up.
                                                            tCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(OleReader("TaxCode"))))

                                                            If Not tCode Is Nothing Then
                                                                objSOPDetailNew.TaxCode = tCode
                                                            End If
                                                        End If
                                                    Else
                                                        WriteLog("User does not have permission to override prices/discounts", "Yes", "SalesOrders", "ERROR", strInvRef, "")

                                                    End If

                                                    ' Comments and analysis codes are applied whether or
                                                    ' not the user could override prices.
                                                    objSOPDetailNew.PickingListComment = strPickingListComment
                                                    objSOPDetailNew.DespatchNoteComment = strDespatchNoteComment
                                                    '=========================
                                                    'Analysis Codes
                                                    '=========================
                                                    Try
                                                        ' Each analysis code has its own Try, so a refused
                                                        ' value only logs an error. The remaining codes are
                                                        ' still set, and the line is still added and posted.
                                                        objSOPDetailNew.AnalysisCode1 = strAnalysis1
                                                    Catch
                                                        WriteLog("Error writing Analysis1. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode2 = strAnalysis2
                                                    Catch
                                                        WriteLog("Error writing Analysis2. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode3 = strAnalysis3
                                                    Catch
                                                        WriteLog("Error writing Analysis3. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode4 = strAnalysis4
                                                    Catch
                                                        WriteLog("Error writing Analysis4. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode5 = strAnalysis5
                                                    Catch
                                                        WriteLog("Error writing Analysis5. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode6 = strAnalysis6
                                                    Catch
                                                        WriteLog("Error writing Analysis6. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode7 = strAnalysis7
                                                    Catch
                                                        WriteLog("Error writing Analysis7. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode8 = strAnalysis8
                                                    Catch
                                                        WriteLog("Error writing Analysis8. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode9 = strAnalysis9
                                                    Catch
                                                        WriteLog("Error writing Analysis9. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode10 = strAnalysis10
                                                    Catch
                                                        WriteLog("Error writing Analysis10. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode11 = strAnalysis11
                                                    Catch
                                                        WriteLog("Error writing Analysis11. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode12 = strAnalysis12
                                                    Catch
                                                        WriteLog("Error writing Analysis12. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode13 = strAnalysis13
                                                    Catch
                                                        WriteLog("Error writing Analysis13. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode14 = strAnalysis14
                                                    Catch
                                                        WriteLog("Error writing Analysis14. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode15 = strAnalysis15
                                                    Catch
                                                        WriteLog("Error writing Analysis15. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode16 = strAnalysis16
                                                    Catch
                                                        WriteLog("Error writing Analysis16. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode17 = strAnalysis17
                                                    Catch
                                                        WriteLog("Error writing Analysis17. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode18 = strAnalysis18
                                                    Catch
                                                        WriteLog("Error writing Analysis18. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode19 = strAnalysis19
                                                    Catch
                                                        WriteLog("Error writing Analysis19. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    Try
                                                        objSOPDetailNew.AnalysisCode20 = strAnalysis20
                                                    Catch
                                                        WriteLog("Error writing Analysis20. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    End Try
                                                    ' The line joins the header's Lines collection and
                                                    ' is then posted on its own, taking the ledger's
                                                    ' RecordCancelledOrdLines setting. This happens line
                                                    ' by line, before the header is confirmed.
                                                    objSOPHeader.Lines.Add(objSOPDetailNew)

                                                    'Post line
                                                    objSOPDetailNew.Post(objSOPledger.Setting.RecordCancelledOrdLines)
                                                    ' Continue While jumps to the next sheet row, so a
                                                    ' line that was built and posted never reaches the
                                                    ' bad-line handling after End Try. The Finally still
                                                    ' runs first. An exception from setting the item,
                                                    ' quantity, price or Post is logged and counted in
                                                    ' the Catch, which cancels the order and stops
                                                    ' reading its rows.
                                                    Continue While

                                                Catch ex As Exception
                                                    WriteLog("Sales Order " & strAccountRef & " / " & strInvRef & "  - line cannot be loaded " & Trim(OleReader("Product")) & " " & ex.Message, "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    blnCorrectLines = False
                                                    intError = intError + 1
                                                    objSOPHeader.Cancel()
                                                    WriteLog("Order cancelled", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                                    Exit While
                                                Finally
                                                    ' Ensure that any allowed warning is removed again, regardless of errors.
                                                    Dim t As Type = GetType(Ex21123Exception)
                                                    ' IsAllowed is checked before each Delete. A warning
                                                    ' that was never registered on this line is
                                                    ' therefore not deleted, for example the price
                                                    ' warnings when the user lacks permission or when an
                                                    ' exception came before they were added.
                                                    If AllowableWarnings.IsAllowed(objSOPDetailNew, t) Then

                                                        AllowableWarnings.Delete(objSOPDetailNew, t)
                                                    End If
                                                    t = GetType(StockItemHoldingInsufficientException)
                                                    If AllowableWarnings.IsAllowed(objSOPDetailNew, t) Then

                                                        AllowableWarnings.Delete(objSOPDetailNew, t)
                                                    End If
                                                    t = GetType(Ex20319Exception) ' get this warning when user cannot pick up bets sales price
                                                    If AllowableWarnings.IsAllowed(objSOPDetailNew, t) Then

                                                        AllowableWarnings.Delete(objSOPDetailNew, t)
                                                    End If
                                                    t = GetType(Ex20320Exception)
                                                    If AllowableWarnings.IsAllowed(objSOPDetailNew, t) Then

                                                        AllowableWarnings.Delete(objSOPDetailNew, t)
                                                    End If
                                                End Try
                                            End If
                                            '------------------------------------------
                                            blnCorrectLines = False
                                            ' Reached only when the product exists but no
                                            ' warehouse row matched, because a matched line
                                            ' always leaves through Continue While. From here
                                            ' blnCorrectLines is False, so this order is never
                                            ' confirmed or posted. Each such line adds 1 to
                                            ' intError.
                                            intError = intError + 1

                                            WriteLog("Sales Order " & strAccountRef & " / " & strInvRef & "  - Bad WH/Product combination " & strWH & "/" & Trim(Convert.ToString(OleReader("Product"))) & " ", "Yes", "SalesOrders", "ERROR", strInvRef, "")

                                            '=============================================================
                                            ' Bad line -----------------------------stop processing SO
                                            '=============================================================
                                            ' The While stops after Cancel, so later rows of the
                                            ' same order are not read against this header.
                                            objSOPHeader.Cancel()

                                            WriteLog("Order cancelled", "Yes", "SalesOrders", "FAIL", "", "")
                                            Exit While

                                        ElseIf Trim(Convert.ToString(OleReader("Product"))).ToLower = "carriage" Then 'escape proces as no stock item exists for carriage
                                            ' Carriage is recognised only when no stock item
                                            ' matched, so a stock item coded carriage takes the
                                            ' stock path. The raw UnitPrice cell is passed on, and
                                            ' reading continues with the next row.
                                            AddAdditionalChargeLine(objSOPHeader, objSOPledger, OleReader("UnitPrice"))
                                        Else
                                            ' An unknown product is handled like a bad
                                            ' warehouse. The order is marked incorrect, 1 is
                                            ' added to intError, the header is cancelled and
                                            ' the remaining rows are not read.
                                            blnCorrectLines = False
                                            ' Counted once for the unknown product, after which
                                            ' the order is cancelled and its later rows are not
                                            ' read.
                                            intError = intError + 1

                                            WriteLog("Sales Order " & strAccountRef & " / " & strInvRef & "  - Product not found " & Trim(Convert.ToString(OleReader("Product"))) & " ", "Yes", "SalesOrders", "ERROR", strInvRef, "")

                                            '=============================================================
                                            ' Bad line -----------------------------stop processing SO
                                            '=============================================================
                                            objSOPHeader.Cancel()
                                            WriteLog("Order cancelled", "Yes", "SalesOrders", "ERROR", strInvRef, "")
                                            Exit While

                                        End If


                                    End While
                                    ' The detail reader and its command are released after the
                                    ' loop, whether it reached the last row or left through Exit
                                    ' While.
                                    OleReader.Close()
                                    OleCmd1.Dispose()
                                    ' This step runs even when the loop cancelled the order. All
                                    ' six name and address fields must be empty to use the invoice
                                    ' address. A phone number or country code alone does not
                                    ' count, so a row with only DelPhoneNo uses the invoice
                                    ' address and the phone is not applied.
                                    If strDelName = "" And strDelAdd1 = "" And strDelAdd2 = "" And strDelAdd3 = "" And strDelAdd4 = "" And strDelPostCode = "" Then
                                        objSOPHeader.UseInvoiceAddress = True
                                    Else
                                        objSOPHeader.UseInvoiceAddress = False

                                        objSOPHeader.SOPDocDelAddress.PostalName = strDelName
                                        objSOPHeader.SOPDocDelAddress.AddressLine1 = strDelAdd1
                                        objSOPHeader.SOPDocDelAddress.AddressLine2 = strDelAdd2
                                        objSOPHeader.SOPDocDelAddress.AddressLine3 = strDelAdd3
                                        objSOPHeader.SOPDocDelAddress.AddressLine4 = strDelAdd4
                                        objSOPHeader.SOPDocDelAddress.PostCode = strDelPostCode
                                        ' An empty phone number leaves the delivery address's
                                        ' telephone number as it was.
                                        If strDelPhoneNo <> "" Then
                                            objSOPHeader.SOPDocDelAddress.TelephoneNo = strDelPhoneNo
                                        End If

                                        ' With DelTaxCode missing (999), the customer's default
                                        ' tax code captured earlier is used. Otherwise the sheet's
                                        ' code is looked up as given.
                                        If intDelTaxCode = 999 Then
                                            objSOPHeader.SOPDocDelAddress.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(intTaxRateCode)
                                        Else
                                            objSOPHeader.SOPDocDelAddress.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(intDelTaxCode)
                                        End If

                                        ' An unknown country code leaves both country fields
                                        ' untouched. A known one sets the code and copies its name
                                        ' into Country.
                                        If strDelCountryCode <> "" Then
                                            Dim objCountryCode As Sage.Accounting.SystemManager.CountryCode
                                            objCountryCode = Sage.Accounting.SystemManager.CountryCodeFactory.Factory.Fetch(strDelCountryCode)
                                            If Not objCountryCode Is Nothing Then
                                                objSOPHeader.SOPDocDelAddress.CountryCode = objCountryCode
                                                objSOPHeader.SOPDocDelAddress.Country = objCountryCode.Name

                                            End If
                                        End If

                                    End If

                                    ' Only orders whose rows all passed reach this point. Confirm
                                    ' runs before Post, and both take the flags set at the start
                                    ' of the method.
                                    If blnCorrectLines = True Then
                                        'save the order
                                        WriteLog("Post Sales Order transaction started", "No", "SalesOrders", "INFO", strInvRef, "")
                                        Try
                                            ' An exception from either Confirm or Post skips the
                                            ' warning cleanup below and goes straight to the
                                            ' commit Catch.
                                            objSOPHeader.Confirm(blnCommitBeforePost, blnUpdateCustomerOrderHeader, blnUpdateStock)
                                            objSOPHeader.Post(blnCommitBeforePost, blnUpdateCustomerOrderHeader)

                                            WriteLog("Sales Order " & strAccountRef & " / " & strInvRef & " posted to Sage ", "No", "SalesOrders", "SUCCESS", strInvRef, "")
                                            txtMessage.Text = "Sales Order " & strAccountRef & " " & strInvRef & " posted to Sage"

                                            ' The five header warnings registered before the
                                            ' customer was set are removed here, on the success
                                            ' path.
                                            AllowableWarnings.Delete(objSOPHeader, GetType(Ex21190Exception))  '  2190 Trying to send order to an OnHold customer in SO transaction
                                            AllowableWarnings.Delete(objSOPHeader, GetType(CustomerHasExceededCreditLimitException)) '   2113 - - customer has exceeded credit limit
                                            AllowableWarnings.Delete(objSOPHeader, GetType(Ex20301Exception))             '   2301 - delivery date is before order date (most likely in past) for SO
                                            AllowableWarnings.Delete(objSOPHeader, GetType(DeliveryDateIsEarlierThanOrderDateException))
                                            AllowableWarnings.Delete(objSOPHeader, GetType(DeliveryDateIsInThePastException))


                                        Catch ex As Exception
                                            ' A failed Confirm or Post is logged with the
                                            ' exception text, counted as one error, and the header
                                            ' is cancelled.
                                            WriteLog("Sales Order " & strAccountRef & " / " & strInvRef & " commit failed " & ex.Message, "Yes", "SalesOrders", "FAIL", strInvRef, "")
                                            txtMessage.Text = "Sales Order " & strAccountRef & " " & strInvRef & " commit failed"
                                            intError = intError + 1
                                            objSOPHeader.Cancel()
                                            WriteLog("Order cancelled", "Yes", "SalesOrders", "FAIL", strInvRef, "")

                                        End Try
                                    End If
                                End If
                            End If

                            ' Counted for every valid header under the limit, including orders
                            ' whose customer, lines or commit failed, so failed orders also use up
                            ' the LoadLimit.
                            intLineCount = intLineCount + 1
                        End If
                    Else
                        ' One error for each unusable header row. No Sage object has been created
                        ' for it.
                        intError = intError + 1
                        WriteLog("On InvRef " & SOHeaderReader.Item("InvRef") & " Customer " & SOHeaderReader.Item("AccountRef") & " InvRef, AccountRef or Date missing, order cannot be processed.", "Yes", "SalesOrders", "Error", "", "")
                    End If


                End While
            End If
            ' The header reader and its command are released only after the last header row has
            ' been handled.
            SOHeaderReader.Close()
            STDSOPHeaderSQLCommand.Dispose()


            ' intError counts skipped header rows, missing or rejected customers, unreadable
            ' detail rows, failed commits, lines without a TaxCode, lines that cannot be loaded
            ' or whose price or discount is not a number, and 1 per bad warehouse or product.
            ' Lines without price permission are not counted.
            If intError > 0 Then
                WriteLog("Finished loading Sales Orders To Sage with " & intError.ToString & " errors.", "Yes", "SalesOrders", "ERROR", "", "")
                txtMessage.Text = "Finished loading Sales Orders To Sage with " & intError.ToString & " errors. Check log file."
            Else
                ' This message appears only when no counted error occurred. Warnings that were
                ' logged but not counted, such as an invalid nominal code or a missing price
                ' permission, do not change it.
                WriteLog("Finished loading Sales Orders To Sage", "No", "SalesOrders", "INFO", "", "")
                txtMessage.Text = "Finished loading Sales Orders To Sage"
            End If


        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            WriteLog("Finished loading Sales Orders To Sage with errors " & ex.Message, "Yes", "SalesOrders", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Orders To Sage with errors "
        Catch ex As Exception
            WriteLog("Finished loading Sales Orders To Sage with errors, .Net Error: " & ex.Message, "Yes", "SalesOrders", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Orders To Sage with errors "

        End Try

        ' Two rounds of collection and finalisation let objects freed by the first round of
        ' finalizers be reclaimed in the second, before control returns to the form.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Class
