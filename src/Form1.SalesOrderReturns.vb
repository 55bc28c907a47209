Imports System.IO
Imports System.Configuration
Imports System.Xml.XPath
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports Sage.Accounting
Imports Sage.ObjectStore
Imports Sage.Accounting.Common
Imports Sage.Accounting.Reporting
Imports Sage.Accounting.Banking
Imports Sage.Accounting.Banking.CashBooks
Imports Sage.Accounting.Banking.BankTransfers
Imports Sage.Accounting.Sales
Imports Sage.Accounting.Stock
Imports Sage.Accounting.BillOfMaterials
Imports Sage.Accounting.Purchasing
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.PriceBook
Imports Sage.Accounting.Projects
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.Payroll
Imports Sage.Accounting.Sage200.SDK
Imports Sage.Accounting.Services
Imports System.Threading
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.WebSync
Imports Sage.Accounting.TaxModule
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.ExpensesPayable
Imports Sage.Accounting.SOP
Imports Sage.Accounting.POP
Imports Sage.Accounting.Common.DocumentNumbering

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads every return header from the spreadsheet and builds one SOP return per valid
    ''' header. For each return it reads the matching detail rows, adds stock lines, overrides
    ''' the delivery address when one is given, then confirms and posts it. Each return is
    ''' handled on its own, so a bad header or line is logged and counted while later rows are
    ''' still read. Exceptions that escape a return's own handlers end the whole load in the
    ''' outer Catch blocks.
    ''' </summary>
    Sub UploadSalesOrderReturnsToSage()
        ' These validity flags are method-level and reused across rows. blnValidHeader covers the
        ' required header cells, blnValidDetail the customer setup, blnValidDetailReader the
        ' opening of the detail rows, blnValidSOPOrderReturnLine all lines of one return, and
        ' blnValidNomcode one line's nominal code. Each is set again when its own stage begins, so
        ' a value from an earlier row never decides a later one.
        Dim blnValidHeader As Boolean = False
        Dim blnValidDetail As Boolean = False
        Dim blnValidSOPOrderReturnLine As Boolean = False
        Dim blnValidDetailReader As Boolean = False
        Dim blnValidNomcode As Boolean = False
        ' Opened once per return, after the header has been saved. The line loop reads it to the
        ' end, and it is closed before the delivery address is set. If opening fails, it is not
        ' read at all for that return.
        Dim dtrExcelDetail As OleDbDataReader

        ' A fresh SOPReturn replaces this for each header that passes validation under the load
        ' limit. The lines, address and warnings of one return therefore never reach the next.
        Dim objSOPReturn As New SOPReturn
        Dim objSOPOrderReturnLines As New SOPOrderReturnLines
        Dim objSOPOrderReturnLine As New SOPOrderReturnLine
        ' Holds the stock item for the current detail row. It is looked up again on every row from
        ' the trimmed Product cell.
        Dim objStockItem As New StockItem
        ' One collection serves the whole run. Each detail row indexes it by product code.
        Dim objStockItems As New StockItems
        ' The view row for the current product and warehouse. It supplies the WarehouseItem that
        ' is placed on the line.
        Dim objWarehouseItem As Sage.Accounting.Stock.Views.WarehouseStockItemView
        ' Built anew, with fresh filters, for every detail row whose product exists. Filters from
        ' an earlier row therefore never stack up.
        Dim objWarehouseItems As Sage.Accounting.Stock.Views.WarehouseStockItemViews
        ' Fetched per header from the account reference. Nothing means an unknown customer: the
        ' header is skipped and one error is counted.
        Dim objCustomer As Sage.Accounting.SalesLedger.Customer
        ' Looked up from the detail TaxCode cell. It is applied to a line only when found, and
        ' only under the price override permission.
        Dim objTaxCode As TaxCode
        ' Fetched from the header RetCountryCode. When found, both the code record and its Name go
        ' onto the delivery address.
        Dim ctyCountry As CountryCode
        ' If creation throws, this may still hold the previous row's specification. It is applied
        ' to a line only while blnValidNomcode is True, so a stale value is never used.
        Dim nspNominalCode As NominalSpecification

        ' Serves three purposes for a return. It is the document number when automatic numbering
        ' is off, the key for selecting detail rows, and the reference shown in log entries.
        Dim strInvoiceRef As String
        Dim strAccountRef As String
        Dim strPostalName As String
        Dim strAddressLine1 As String
        Dim strAddressLine2 As String
        Dim strAddressLine3 As String
        Dim strAddressLine4 As String
        Dim strPostCode As String
        ' The trimmed WH cell. It must match a warehouse name exactly when the warehouse stock
        ' record is looked up.
        Dim strWH As String
        ' Holds either a real header tax code or the 999 marker. It is read only inside the
        ' delivery address block.
        Dim intTaxCode As Integer
        Dim dtDocumentdate As Date
        Dim dtRequestedDeliveryDate As Date
        Dim dtPromisedDeliveryDate As Date
        Dim strCustomerDocumentNo As String
        Dim strCountryCode As String
        ' Passed unchanged to DocumentDiscountPercentValue on the return. A value of 0 means no
        ' discount.
        Dim dblDocumentDiscountPercentValue As Double
        Dim strPickingListComment As String
        Dim strDespatchNoteComment As String
        ' The nominal code, cost centre and department are combined into one nominal specification
        ' per line. When a cell is blank, its empty string is passed as it is.
        Dim strNominalCode As String
        Dim strCostCentre As String
        Dim strDepartment As String
        ' The twenty analysis strings are filled for every detail row, empty when the cell is
        ' blank. Each is written to the matching AnalysisCode property of the line.
        Dim strAnalysis1 As String
        Dim strAnalysis2 As String
        Dim strAnalysis3 As String
        Dim strAnalysis4 As String
        Dim strAnalysis5 As String
        Dim strAnalysis6 As String
        Dim strAnalysis7 As String
        Dim strAnalysis8 As String
        Dim strAnalysis9 As String
        Dim strAnalysis10 As String
        Dim strAnalysis11 As String
        Dim strAnalysis12 As String
        Dim strAnalysis13 As String
        Dim strAnalysis14 As String
        Dim strAnalysis15 As String
        Dim strAnalysis16 As String
        Dim strAnalysis17 As String
        Dim strAnalysis18 As String
        Dim strAnalysis19 As String
        Dim strAnalysis20 As String
        ' Header, customer, detail reader, line and posting failures each add to this count.
        ' Nominal code misses and analysis write failures are logged without adding to it.
        Dim intError As Integer


        ' ************************************************************
        Dim blnWarnDelInPast As Boolean = True
        ' ************************************************************


        Try
            ' Run-level entries like this one pass an empty fifth argument. Entries about a single
            ' return pass strInvoiceRef there.
            WriteLog("Starting Loading Sales Order Returns To Sage", "No", "SalesOrderReturns", "INFO", "", "")

            ' Counts errors across all returns in this run, and is reported in the summary at
            ' the end.
            intError = 0
            ' Counts headers that passed validation and were taken up under LoadLimit. Headers
            ' rejected for missing fields do not advance it.
            Dim intLoadCount As Integer = 0
            ' One holder, reused for every warning type registered on or removed from a line.
            Dim typWarning As Type

            ' The header command runs once. Its reader is consumed forward only, and both are
            ' released after the loop.
            Dim cmdHeader As OleDbCommand = ExcelSORetHeaderConnection()
            Dim dtrHeader As OleDbDataReader = cmdHeader.ExecuteReader()


            ' With no header rows the loop is skipped. intError stays 0, so the run ends with the
            ' plain finished message.
            If dtrHeader.HasRows Then
                ' Every row ends in DoEvents, whether it was processed, skipped by the limit or
                ' rejected.
                Do While dtrHeader.Read()

                    ' Reset for each header row. Any missing required field below clears it.
                    blnValidHeader = True

                    If dtrHeader("InvRef") Is DBNull.Value Then
                        blnValidHeader = False
                    Else
                        ' This value only feeds the validity decision. A processed header re-reads
                        ' InvRef and cuts it to 30 characters before any use.
                        strInvoiceRef = dtrHeader("InvRef")
                    End If
                    If dtrHeader("CustOrderNo") Is DBNull.Value Then
                        strCustomerDocumentNo = ""
                    Else
                        ' A missing customer order number becomes an empty CustomerDocumentNo on
                        ' the return.
                        strCustomerDocumentNo = dtrHeader("CustOrderNo")
                    End If
                    ' The six address parts default to empty strings. One test after the line loop
                    ' can then tell whether any return address was given.
                    If dtrHeader("RetName") Is DBNull.Value Then
                        strPostalName = ""
                    Else
                        strPostalName = dtrHeader("RetName")
                    End If
                    If dtrHeader("RetAdd1") Is DBNull.Value Then
                        strAddressLine1 = ""
                    Else
                        strAddressLine1 = dtrHeader("RetAdd1")
                    End If
                    If dtrHeader("RetAdd2") Is DBNull.Value Then
                        strAddressLine2 = ""
                    Else
                        strAddressLine2 = dtrHeader("RetAdd2")
                    End If
                    If dtrHeader("RetAdd3") Is DBNull.Value Then
                        strAddressLine3 = ""
                    Else
                        strAddressLine3 = dtrHeader("RetAdd3")
                    End If
                    If dtrHeader("RetAdd4") Is DBNull.Value Then
                        strAddressLine4 = ""
                    Else
                        strAddressLine4 = dtrHeader("RetAdd4")
                    End If
                    If dtrHeader("RetPostCode") Is DBNull.Value Then
                        strPostCode = ""
                    Else
                        strPostCode = dtrHeader("RetPostCode")
                    End If
                    If dtrHeader("RetCountryCode") Is DBNull.Value Then
                        strCountryCode = ""
                    Else
                        ' Used only when a delivery address is given and the code is found.
                        strCountryCode = dtrHeader("RetCountryCode")
                    End If
                    If dtrHeader("RetTaxCode") Is DBNull.Value Then
                        ' 999 marks "no header tax code". Any other value is looked up and
                        ' applied at the delivery address.
                        intTaxCode = 999
                    Else
                        ' The cell is converted to Integer implicitly. A cell that cannot be
                        ' converted throws outside any handler for this row, which ends the whole
                        ' load in the outer Catch blocks.
                        intTaxCode = dtrHeader("RetTaxCode")
                    End If

                    ' Check Account Reference is present
                    If dtrHeader("AccountRef") Is DBNull.Value Or dtrHeader("AccountRef").ToString = "" Then
                        ' An empty string counts as missing as well as a null cell.
                        blnValidHeader = False
                    End If

                    ' Check Invoice Date is present
                    If dtrHeader("Date") Is DBNull.Value Then
                        ' A missing date makes the header invalid, even though the date field
                        ' below still falls back to today for it.
                        blnValidHeader = False
                    End If

                    ' A present but unconvertible date falls back to today and does not
                    ' invalidate the header.
                    If dtrHeader("Date") Is DBNull.Value Then
                        ' A null date only reaches this line on a header that is already invalid,
                        ' so this value never goes onto a saved return.
                        dtDocumentdate = Date.Today
                    Else
                        Try
                            dtDocumentdate = dtrHeader("Date")
                        Catch ex As Exception
                            dtDocumentdate = Date.Today
                        End Try
                    End If

                    ' Requested delivery falls back to the document date, and promised
                    ' delivery falls back to requested delivery. For example, a header dated
                    ' 10 with neither delivery date set gets 10 for all three.
                    If dtrHeader("DateRequested") Is DBNull.Value Then
                        dtRequestedDeliveryDate = dtDocumentdate
                    Else
                        Try
                            dtRequestedDeliveryDate = dtrHeader("DateRequested")
                        Catch ex As Exception
                            dtRequestedDeliveryDate = dtDocumentdate
                        End Try
                    End If

                    If dtrHeader("DatePromised") Is DBNull.Value Then
                        dtPromisedDeliveryDate = dtRequestedDeliveryDate
                    Else
                        Try
                            dtPromisedDeliveryDate = dtrHeader("DatePromised")
                        Catch ex As Exception
                            dtPromisedDeliveryDate = dtRequestedDeliveryDate
                        End Try
                    End If

                    ' Taken as a document discount percentage. An empty or non-numeric value
                    ' gives no discount.
                    If dtrHeader("OrderDiscount") Is DBNull.Value Then
                        dblDocumentDiscountPercentValue = 0
                    Else
                        Try
                            dblDocumentDiscountPercentValue = dtrHeader("OrderDiscount")
                        Catch ex As Exception
                            dblDocumentDiscountPercentValue = 0
                        End Try
                    End If


                    ' Invalid headers take the Else branch at the end, which logs the raw InvRef
                    ' and AccountRef and counts one error.
                    If blnValidHeader = True Then
                        ' Headers are only processed while intLoadCount is below LoadLimit.
                        If intLoadCount < LoadLimit Then

                            ' Cut to 30 characters before use as document number, in log text
                            ' and as the detail row key. For example, a 35-character InvRef
                            ' keeps only its first 30 characters.
                            strInvoiceRef = Microsoft.VisualBasic.Left(Convert.ToString(dtrHeader("InvRef")), 30)

                            ' The account reference is used in full, not cut, both for the
                            ' customer fetch and for selecting detail rows.
                            strAccountRef = dtrHeader("AccountRef")

                            ' Ledger settings are read from this object for document numbering
                            ' and for recording cancelled lines.
                            Dim SOPLedger As SOPLedger = SOPLedger.CreateNew


                            ' A new object for each header. It is saved only if the customer and
                            ' the header fields are set without an exception.
                            objSOPReturn = New SOPReturn
                            objSOPReturn.EntryType = SOPOrderEntryTypeEnum.SOPEntryTypeStandard                          ' Set Return type (not charge)

                            ' Looks up the customer by the spreadsheet account reference.
                            ' Nothing here is handled just below as an unknown customer.
                            objCustomer = CustomerFactory.Factory.Fetch(strAccountRef)

                            ' These warnings are registered on this return before the customer
                            ' and dates are set, so raising them does not stop the return.
                            ' They are removed again only after a successful post.
                            Sage.Accounting.Application.AllowableWarnings.Add(objSOPReturn, GetType(Sage.Accounting.Exceptions.Ex21190Exception))
                            ' All five warning types are registered on this return object only.
                            ' They are removed together after a successful Confirm and Post. On a
                            ' cancelled or never-saved return they stay registered.
                            Sage.Accounting.Application.AllowableWarnings.Add(objSOPReturn, GetType(Sage.Accounting.Exceptions.CustomerHasExceededCreditLimitException))
                            Sage.Accounting.Application.AllowableWarnings.Add(objSOPReturn, GetType(Sage.Accounting.Exceptions.Ex20301Exception))
                            Sage.Accounting.Application.AllowableWarnings.Add(objSOPReturn, GetType(Sage.Accounting.Exceptions.DeliveryDateIsEarlierThanOrderDateException))
                            Sage.Accounting.Application.AllowableWarnings.Add(objSOPReturn, GetType(Sage.Accounting.Exceptions.DeliveryDateIsInThePastException))

                            ' An unknown customer leaves blnValidDetail False, so Update is never
                            ' called and nothing is saved for this header. intLoadCount still
                            ' counts it toward LoadLimit.
                            If objCustomer Is Nothing Then
                                intError = intError + 1
                                blnValidDetail = False  ' Skip transaction
                                ' The raw AccountRef cell is written to the log.
                                WriteLog("On InvRef " & strInvoiceRef & " Customer " & dtrHeader("AccountRef") & "  does not exist, order cannot be processed.", "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                            Else
                                Try
                                    ' Setting the customer is the first call here that can throw
                                    ' for a known account. Any exception from here through the
                                    ' discount and order number is handled by the Catch below.
                                    objSOPReturn.Customer = objCustomer
                                    ' With automatic numbering on, Sage assigns the number.
                                    ' The spreadsheet reference is then used only to find
                                    ' detail rows and to label log entries.
                                    If Not SOPLedger.Setting.AutoGenOrderReturnNos Then
                                        ' The reference was cut to 30 characters, so two
                                        ' spreadsheet references sharing their first 30 characters
                                        ' give the same document number here.
                                        objSOPReturn.DocumentNo = strInvoiceRef
                                    Else
                                        ' Letting Sage Provide the Number 
                                        objSOPReturn.DocumentNo = TemporaryDocumentNumberManager.GetNextTemporaryDocumentNumber
                                    End If
                                    ' The three dates come from the fallback chain above, so each
                                    ' is always set, even when its cell was blank or unreadable.
                                    objSOPReturn.DocumentDate = dtDocumentdate
                                    objSOPReturn.RequestedDeliveryDate = dtRequestedDeliveryDate
                                    objSOPReturn.PromisedDeliveryDate = dtPromisedDeliveryDate
                                    objSOPReturn.DiscountOrSurchargeType = DiscountOrSurchargeTypeEnum.DiscountValue            ' Document Value Discount
                                    ' The spreadsheet value goes in as read, for example 5 for a
                                    ' cell holding 5.
                                    objSOPReturn.DocumentDiscountPercentValue = dblDocumentDiscountPercentValue
                                    objSOPReturn.CustomerDocumentNo = strCustomerDocumentNo

                                    ' Only this path lets the header be saved and its detail rows
                                    ' read.
                                    blnValidDetail = True

                                Catch ExceptionErr As Exception
                                    ' Failed to get object
                                    If objCustomer.OnHold Then
                                        ' objCustomer cannot be Nothing in this Catch, because it
                                        ' sits in the branch where the fetch returned a customer.
                                        ' OnHold only chooses which message is logged; both paths
                                        ' count one error.
                                        WriteLog("On InvRef " & strInvoiceRef & " Customer " & dtrHeader("AccountRef") & "  is on hold, order cannot be processed.", "Yes", "SalesOrderReturns", "ERRO", strInvoiceRef, "")
                                    Else
                                        WriteLog("On InvRef " & strInvoiceRef & " there is a problem with Customer " & dtrHeader("AccountRef") & ", order cannot be processed.", "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                    End If
                                    blnValidDetail = False
                                    intError = intError + 1
                                End Try
                            End If

                            If blnValidDetail = True Then
                                ' The header is saved and locked before any detail row is
                                ' read. A return whose lines later fail, or whose detail read
                                ' fails, is cancelled.
                                objSOPReturn.Update()
                                ' The return stays locked from this point while lines are added
                                ' and it is confirmed and posted.
                                Sage.Accounting.Application.Lock(objSOPReturn)
                                ' Load Detail Lines

                                ' Open detail lines
                                ' Detail rows are selected with the shortened invoice
                                ' reference and the account reference of this header.
                                Dim cmdDetail As OleDbCommand = ExcelSORetDetailConnection(strInvoiceRef, strAccountRef)
                                Try
                                    ' Any failure opening the detail rows is reported with the
                                    ' numeric format message, whatever its cause.
                                    dtrExcelDetail = cmdDetail.ExecuteReader()
                                    blnValidDetailReader = True
                                Catch
                                    blnValidDetailReader = False
                                    WriteLog("Sales Order Return " & strInvoiceRef & " Error getting data from Excel - numeric format ", "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                    ' txtMessage shows only the latest status; each later message
                                    ' overwrites it.
                                    txtMessage.Text = "Sales Order Return " & strInvoiceRef & " Error getting data from Excel - numeric format"
                                    intError = intError + 1
                                    ' The saved header is cancelled here. blnValidDetailReader is
                                    ' False, so the line loop, the address and the posting are all
                                    ' skipped for this return.
                                    objSOPReturn.Cancel()
                                End Try

                                If blnValidDetailReader = True Then
                                    ' Set once per return, not once per line. One bad line
                                    ' stops the whole return from being confirmed and posted,
                                    ' but lines already added stay attached to it. When the
                                    ' detail reader yields no rows, the flag stays True and a
                                    ' header with no lines goes on to Confirm and Post.
                                    blnValidSOPOrderReturnLine = True

                                    ' Each Read gives one detail row, which adds at most one
                                    ' standard item line.
                                    Do While dtrExcelDetail.Read

                                        ' Each row starts as valid here. The nominal lookup
                                        ' further down sets the final value before the line uses
                                        ' it.
                                        blnValidNomcode = True

                                        ' A missing VATAmount, Value or TaxCode blocks posting
                                        ' of the whole return and counts an error. The loop
                                        ' carries on, so every missing value on the return is
                                        ' logged; a row without TaxCode is skipped.
                                        If dtrExcelDetail("VATAmount") Is DBNull.Value Then
                                            ' The row still goes on to be checked and may still
                                            ' add a line. The return as a whole will be cancelled
                                            ' after the loop.
                                            WriteLog("Error loading Sales Order Return To Sage - missing VATAmount", "Yes", "SalesOrdersReturns", "ERROR", strInvoiceRef, "")
                                            txtMessage.Text = "Error loading Sales Order Return To Sage - missing VATAmount"
                                            blnValidSOPOrderReturnLine = False
                                            intError = intError + 1
                                        End If

                                        If dtrExcelDetail("Value") Is DBNull.Value Then
                                            ' As with VATAmount, a missing Value does not stop
                                            ' this row adding a line, but the return is cancelled
                                            ' after the loop.
                                            WriteLog("Error loading Sales Order Return To Sage  - missing Value", "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                            txtMessage.Text = "Error loading Sales Order Return To Sage - missing Value"
                                            blnValidSOPOrderReturnLine = False
                                            intError = intError + 1
                                        End If

                                        If dtrExcelDetail("TaxCode") Is DBNull.Value Then
                                            WriteLog("Error loading Sales Order Return To Sage - missing TaxCode", "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                            txtMessage.Text = "Error loading Sales Order Return To Sage - missing TaxCode"
                                            blnValidSOPOrderReturnLine = False
                                            intError = intError + 1
                                            ' The row is skipped before any stock or line work. No
                                            ' line is added for it, and its comment and analysis
                                            ' cells are never read.
                                            Continue Do
                                        End If

                                        If dtrExcelDetail("PickingListComment") Is DBNull.Value Then
                                            strPickingListComment = ""
                                        Else
                                            ' Comments are cut to 160 characters, the length
                                            ' noted where they are set on the line.
                                            strPickingListComment = Microsoft.VisualBasic.Left(dtrExcelDetail("PickingListComment"), 160)
                                        End If

                                        If dtrExcelDetail("DespatchNoteComment") Is DBNull.Value Then
                                            strDespatchNoteComment = ""
                                        Else
                                            ' The despatch note comment follows the same rule: its
                                            ' first 160 characters, or empty when blank.
                                            strDespatchNoteComment = Microsoft.VisualBasic.Left(dtrExcelDetail("DespatchNoteComment"), 160)
                                        End If

                                        If dtrExcelDetail("Analysis1") Is DBNull.Value Then
                                            strAnalysis1 = ""
                                        Else
                                            ' Analysis values are cut to 60 characters each.
                                            strAnalysis1 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis1"), 60)
                                        End If

                                        ' Each analysis cell follows the same pattern: empty when
                                        ' blank, otherwise its text cut to 60 characters. Both
                                        ' branches assign, so nothing carries over from the
                                        ' previous row.
                                        If dtrExcelDetail("Analysis2") Is DBNull.Value Then
                                            strAnalysis2 = ""
                                        Else
                                            strAnalysis2 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis2"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis3") Is DBNull.Value Then
                                            strAnalysis3 = ""
                                        Else
                                            strAnalysis3 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis3"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis4") Is DBNull.Value Then
                                            strAnalysis4 = ""
                                        Else
                                            strAnalysis4 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis4"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis5") Is DBNull.Value Then
                                            strAnalysis5 = ""
                                        Else
                                            strAnalysis5 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis5"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis6") Is DBNull.Value Then
                                            strAnalysis6 = ""
                                        Else
                                            strAnalysis6 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis6"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis7") Is DBNull.Value Then
                                            strAnalysis7 = ""
                                        Else
                                            strAnalysis7 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis7"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis8") Is DBNull.Value Then
                                            strAnalysis8 = ""
                                        Else
                                            strAnalysis8 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis8"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis9") Is DBNull.Value Then
                                            strAnalysis9 = ""
                                        Else
                                            strAnalysis9 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis9"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis10") Is DBNull.Value Then
                                            strAnalysis10 = ""
                                        Else
                                            strAnalysis10 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis10"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis11") Is DBNull.Value Then
                                            strAnalysis11 = ""
                                        Else
                                            strAnalysis11 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis11"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis12") Is DBNull.Value Then
                                            strAnalysis12 = ""
                                        Else
                                            strAnalysis12 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis12"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis13") Is DBNull.Value Then
                                            strAnalysis13 = ""
                                        Else
                                            strAnalysis13 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis13"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis14") Is DBNull.Value Then
                                            strAnalysis14 = ""
                                        Else
                                            strAnalysis14 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis14"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis15") Is DBNull.Value Then
                                            strAnalysis15 = ""
                                        Else
                                            strAnalysis15 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis15"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis16") Is DBNull.Value Then
                                            strAnalysis16 = ""
                                        Else
                                            strAnalysis16 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis16"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis17") Is DBNull.Value Then
                                            strAnalysis17 = ""
                                        Else
                                            strAnalysis17 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis17"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis18") Is DBNull.Value Then
                                            strAnalysis18 = ""
                                        Else
                                            strAnalysis18 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis18"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis19") Is DBNull.Value Then
                                            strAnalysis19 = ""
                                        Else
                                            strAnalysis19 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis19"), 60)
                                        End If

                                        If dtrExcelDetail("Analysis20") Is DBNull.Value Then
                                            strAnalysis20 = ""
                                        Else
                                            strAnalysis20 = Microsoft.VisualBasic.Left(dtrExcelDetail("Analysis20"), 60)
                                        End If

                                        If dtrExcelDetail("NomCode") Is DBNull.Value Then
                                            ' A blank nominal code gives an empty string. It still
                                            ' goes into CreateNew and the existence check below,
                                            ' with the same result as a code that is not found.
                                            strNominalCode = ""
                                        Else
                                            ' Cut to 8 characters, then trimmed. For example, "
                                            ' 40100 " becomes "40100". The same applies to cost
                                            ' centre and department.
                                            strNominalCode = Trim(Microsoft.VisualBasic.Left(dtrExcelDetail("NomCode"), 8))
                                        End If

                                        If dtrExcelDetail("CostCentre") Is DBNull.Value Then
                                            strCostCentre = ""
                                        Else
                                            strCostCentre = Trim(Microsoft.VisualBasic.Left(dtrExcelDetail("CostCentre"), 8))
                                        End If

                                        If dtrExcelDetail("Dept") Is DBNull.Value Then
                                            strDepartment = ""
                                        Else
                                            strDepartment = Trim(Microsoft.VisualBasic.Left(dtrExcelDetail("Dept"), 8))
                                        End If

                                        ' An invalid or missing nominal code does not reject
                                        ' the line. The line is added without this nominal
                                        ' specification, and the log entry is written with
                                        ' "No".
                                        Try
                                            ' CreateNew builds the specification from the three
                                            ' parts. The separate Fetch then decides whether a
                                            ' matching nominal code exists.
                                            nspNominalCode = NominalSpecificationFactory.Factory.CreateNew(strNominalCode, strCostCentre, strDepartment)
                                            If Not Sage.Accounting.NominalLedger.NominalCodeFactory.Factory.Fetch(nspNominalCode) Is Nothing Then
                                                blnValidNomcode = True
                                            Else
                                                ' The three parts are logged with slashes between
                                                ' them, for example 40100/ABC/ when the department
                                                ' is blank.
                                                WriteLog("Nominal code supplied does not exist - ignored (" & strNominalCode & "/" & strCostCentre & "/" & strDepartment & ")", "No", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                                blnValidNomcode = False
                                            End If
                                        Catch ExceptionErr As Exception
                                            ' Failed to get object
                                            WriteLog("Nominal code supplied does not exist - ignored (" & strNominalCode & "/" & strCostCentre & "/" & strDepartment & ")", "No", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                            ' Any exception from creating or fetching the
                                            ' specification is treated the same as a code that is
                                            ' not found.
                                            blnValidNomcode = False
                                        End Try

                                        Try
                                            ' Any exception from this lookup is absorbed here.
                                            ' Whatever this line assigns is overwritten by the
                                            ' lookup on the next line.
                                            objStockItem = objStockItems(Trim(dtrExcelDetail("Product")))
                                        Catch exceptionError As Exception
                                            objStockItem = Nothing
                                        End Try

                                        ' This lookup is the one the existence check below uses;
                                        ' Convert.ToString turns a blank Product cell into an
                                        ' empty string. It has no Try of its own, so an exception
                                        ' here would reach the outer Catch blocks and end the
                                        ' load.
                                        objStockItem = objStockItems(Trim(Convert.ToString(dtrExcelDetail("Product"))))
                                        ' Convert.ToString turns a blank WH cell into an empty
                                        ' string, which is then looked up as a warehouse name.
                                        strWH = Trim(Convert.ToString(dtrExcelDetail("WH")))

                                        ' Check if item exists
                                        If objStockItem IsNot Nothing Then

                                            ' Get the Warehouse Item
                                            objWarehouseItems = New Sage.Accounting.Stock.Views.WarehouseStockItemViews
                                            ' Matches the stock item and the warehouse by its
                                            ' name. The name is the trimmed WH cell, so it must
                                            ' equal the warehouse name exactly.
                                            objWarehouseItems.Query.Filters.Add(New Sage.ObjectStore.Filter("Item", objStockItem.Item))
                                            objWarehouseItems.Query.Filters.Add(New Sage.ObjectStore.Filter("[Warehouse].[Name]", strWH))
                                            ' Find runs the query with both filters. An empty
                                            ' result gives the loop below nothing to visit.
                                            objWarehouseItems.Query.Find()

                                            ' Reset first so an empty query result leaves
                                            ' Nothing. If several warehouse records match, the
                                            ' loop leaves the last one in objWarehouseItem.
                                            objWarehouseItem = Nothing
                                            ' The loop variable is the method-level
                                            ' objWarehouseItem, so it keeps the last visited row
                                            ' after Next.
                                            For Each objWarehouseItem In objWarehouseItems
                                            Next



                                            ' The line needs this warehouse record to get its
                                            ' WarehouseItem.
                                            If objWarehouseItem IsNot Nothing Then
                                                ' The line is tied to this return before the item
                                                ' and warehouse are set.
                                                Dim objSOPStandardItemLine As New SOPStandardItemLine
                                                objSOPStandardItemLine.SOPOrderReturn = objSOPReturn

                                                Try
                                                    ' Item is set before the nominal specification and
                                                    ' the warehouse item. A failure here or at any later
                                                    ' step jumps to the Catch, which marks the return
                                                    ' invalid.
                                                    objSOPStandardItemLine.Item = objStockItem
                                                    ' When blnValidNomcode is False, this assignment is
                                                    ' skipped and the line keeps whatever specification
                                                    ' it already had.
                                                    If blnValidNomcode Then objSOPStandardItemLine.NominalSpecification = nspNominalCode
                                                    ' The warehouse item comes from the view row found
                                                    ' above, not from the view itself.
                                                    objSOPStandardItemLine.WarehouseItem = objWarehouseItem.WarehouseItem

                                                    ' The fulfilment method is only forced to 0 when the
                                                    ' user may override it. Otherwise Sage keeps its own
                                                    ' choice.
                                                    If objSOPReturn.SOPUserPermission.OverrideFulfilmentMethod = True Then objSOPStandardItemLine.FulfilmentMethod = SOPOrderFulfilmentMethodEnum.SOPFulFilDefault

                                                    ' Registered on the line so that low stock does not
                                                    ' stop a return line being added.
                                                    typWarning = GetType(Sage.Accounting.Exceptions.StockItemHoldingInsufficientException)
                                                    ' Registered before LineQuantity is set, and removed
                                                    ' again in the Finally block below.
                                                    Sage.Accounting.Application.AllowableWarnings.Add(objSOPStandardItemLine, typWarning)

                                                    ' CDbl throws on a blank or non-numeric Qty. The
                                                    ' Catch below then logs and counts the line, and the
                                                    ' return is cancelled.
                                                    objSOPStandardItemLine.LineQuantity = CDbl(dtrExcelDetail("Qty"))

                                                    ' Price, discount and line tax code are taken from
                                                    ' the spreadsheet only when the user may override
                                                    ' prices and discounts. Otherwise those columns are
                                                    ' not applied and the line keeps the values Sage
                                                    ' sets.
                                                    If objSOPReturn.SOPUserPermission.OverridePricesDiscounts = True Then

                                                        ' Registered on the line before the price is set, so
                                                        ' this warning does not reject the line.
                                                        typWarning = GetType(Sage.Accounting.Exceptions.Ex20319Exception)
                                                        Sage.Accounting.Application.AllowableWarnings.Add(objSOPStandardItemLine, typWarning)
                                                        ' CDbl throws on a blank or non-numeric UnitPrice.
                                                        ' The line then goes to the Catch, and the return is
                                                        ' cancelled after the loop.
                                                        objSOPStandardItemLine.UnitSellingPrice = CDbl(dtrExcelDetail("UnitPrice"))

                                                        ' Registered before the discount is set, for the
                                                        ' same reason.
                                                        typWarning = GetType(Sage.Accounting.Exceptions.Ex20320Exception)
                                                        Sage.Accounting.Application.AllowableWarnings.Add(objSOPStandardItemLine, typWarning)
                                                        ' An empty DiscountAmount gives no discount.
                                                        If Not dtrExcelDetail("DiscountAmount") Is DBNull.Value Then objSOPStandardItemLine.UnitDiscountValue = dtrExcelDetail("DiscountAmount")

                                                        ' The TaxCode cell is trimmed and converted to an
                                                        ' integer. An unknown code leaves the line's tax
                                                        ' code as it was.
                                                        objTaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(dtrExcelDetail("TaxCode"))))
                                                        ' The CInt in the fetch just above throws on a
                                                        ' TaxCode cell that is not a whole number, which
                                                        ' fails the line. The earlier null check only guards
                                                        ' against an empty cell.
                                                        If objTaxCode IsNot Nothing Then
                                                            objSOPStandardItemLine.TaxCode = objTaxCode
                                                        End If
                                                    End If

                                                    ' Set after price and tax, from the value already
                                                    ' cut to 160 characters.
                                                    objSOPStandardItemLine.PickingListComment = strPickingListComment  ' 160 Characters
                                                    objSOPStandardItemLine.DespatchNoteComment = strDespatchNoteComment    ' 160 Characters

                                                    ' Each analysis code has its own Try. A rejected
                                                    ' code is logged and the remaining codes and the
                                                    ' line itself are still written.
                                                    Try
                                                        ' A failed analysis write is logged, but it neither
                                                        ' counts an error nor marks the return invalid.
                                                        objSOPStandardItemLine.AnalysisCode1 = strAnalysis1
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis1. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode2 = strAnalysis2
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis2. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode3 = strAnalysis3
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis3. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode4 = strAnalysis4
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis4. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode5 = strAnalysis5
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis5. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode6 = strAnalysis6
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis6. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode7 = strAnalysis7
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis7. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode8 = strAnalysis8
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis8. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode9 = strAnalysis9
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis9. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode10 = strAnalysis10
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis10. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode11 = strAnalysis11
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis11. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode12 = strAnalysis12
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis12. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode13 = strAnalysis13
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis13. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode14 = strAnalysis14
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis14. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode15 = strAnalysis15
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis15. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode16 = strAnalysis16
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis16. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode17 = strAnalysis17
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis17. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode18 = strAnalysis18
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis18. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        objSOPStandardItemLine.AnalysisCode19 = strAnalysis19
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis19. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    Try
                                                        ' The last analysis code is handled like the others.
                                                        ' After it, the line is added to the return.
                                                        objSOPStandardItemLine.AnalysisCode20 = strAnalysis20
                                                    Catch ex As Exception
                                                        WriteLog("Error writing Analysis20. Ensure amending is allowed", "Yes", "SalesOrders", "ERROR", strInvoiceRef, "")
                                                    End Try

                                                    ' The line is added to the return's collection
                                                    ' before being posted, and the ledger's setting for
                                                    ' recording cancelled lines is passed to the post.
                                                    objSOPReturn.Lines.Add(objSOPStandardItemLine)

                                                    ' If Post throws, the line has already been added to
                                                    ' the return's Lines collection. The Catch marks the
                                                    ' return invalid, so it is cancelled after the loop.
                                                    objSOPStandardItemLine.Post(SOPLedger.Setting.RecordCancelledOrdLines)

                                                Catch ex As Exception
                                                    ' Any failure between setting the item and posting
                                                    ' the line lands here. Later rows are still read, so
                                                    ' every bad line on the return is logged.
                                                    blnValidSOPOrderReturnLine = False
                                                    intError = intError + 1
                                                    ' The message carries the trimmed product code
                                                    ' followed by the Sage exception text.
                                                    WriteLog("Sales Order Returns " & strAccountRef & " / " & strInvoiceRef & "  - line cannot be loaded " & Trim(dtrExcelDetail("Product")) & " " & ex.Message, "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                                Finally
                                                    ' This runs whether or not the line was added, so
                                                    ' line warnings never outlive their line. IsAllowed
                                                    ' is checked first because Ex20319 and Ex20320 are
                                                    ' only registered when the price override permission
                                                    ' is held.
                                                    typWarning = GetType(Sage.Accounting.Exceptions.StockItemHoldingInsufficientException)
                                                    ' An exception while setting the item, nominal
                                                    ' specification or warehouse item comes before the
                                                    ' stock warning is registered. So this type also
                                                    ' needs the IsAllowed check.
                                                    If Sage.Accounting.Application.AllowableWarnings.IsAllowed(objSOPStandardItemLine, typWarning) Then
                                                        ' Delete runs only for a type that IsAllowed reports
                                                        ' as registered on this line.
                                                        Sage.Accounting.Application.AllowableWarnings.Delete(objSOPStandardItemLine, typWarning)
                                                    End If
                                                    typWarning = GetType(Sage.Accounting.Exceptions.Ex20319Exception)
                                                    If Sage.Accounting.Application.AllowableWarnings.IsAllowed(objSOPStandardItemLine, typWarning) Then
                                                        Sage.Accounting.Application.AllowableWarnings.Delete(objSOPStandardItemLine, typWarning)
                                                    End If
                                                    typWarning = GetType(Sage.Accounting.Exceptions.Ex20320Exception)
                                                    If Sage.Accounting.Application.AllowableWarnings.IsAllowed(objSOPStandardItemLine, typWarning) Then
                                                        Sage.Accounting.Application.AllowableWarnings.Delete(objSOPStandardItemLine, typWarning)
                                                    End If
                                                End Try

                                            Else
                                                ' A product with no stock record in the named
                                                ' warehouse counts as an error and blocks posting of
                                                ' the return.
                                                blnValidSOPOrderReturnLine = False
                                                ' For example, a real product with a WH cell naming
                                                ' a warehouse that holds no record for it lands
                                                ' here. The log shows both as WH/Product.
                                                intError = intError + 1
                                                WriteLog("Sales Order Returns " & strAccountRef & " / " & strInvoiceRef & "  - Bad WH/Product combination " & strWH & "/" & Trim(Convert.ToString(dtrExcelDetail("Product"))) & " ", "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                            End If
                                        Else
                                            ' Reached when the stock item lookup gives Nothing for
                                            ' the Product cell. The row adds no line, and the
                                            ' return will be cancelled after the loop.
                                            blnValidSOPOrderReturnLine = False
                                            intError = intError + 1
                                            WriteLog("Sales Order Returns " & strAccountRef & " / " & strInvoiceRef & "  - Product not found " & Trim(Convert.ToString(dtrExcelDetail("Product"))) & " ", "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                        End If
                                    Loop

                                    ' Closed before the address and posting steps, whether or not
                                    ' any line failed.
                                    dtrExcelDetail.Close()

                                    ' The delivery address is replaced only if at least one of
                                    ' name, address lines or postcode is filled. The header
                                    ' tax code and country are applied only inside this block.
                                    ' For example, a header with only RetCountryCode and
                                    ' RetTaxCode set keeps the invoice address and ignores
                                    ' both values.
                                    If Not (strPostalName = "" And strAddressLine1 = "" And strAddressLine2 = "" And strAddressLine3 = "" And strAddressLine4 = "" And strPostCode = "") Then
                                        ' With the invoice address switched off, the return uses
                                        ' the delivery address fields set below.
                                        objSOPReturn.UseInvoiceAddress = False
                                        ' Empty fields are written too, so a partial address
                                        ' replaces the whole delivery address. For example, with
                                        ' only RetName and RetPostCode given, the four address
                                        ' lines are set to empty.
                                        objSOPReturn.SOPDocDelAddress.PostalName = strPostalName
                                        objSOPReturn.SOPDocDelAddress.AddressLine1 = strAddressLine1
                                        objSOPReturn.SOPDocDelAddress.AddressLine2 = strAddressLine2
                                        objSOPReturn.SOPDocDelAddress.AddressLine3 = strAddressLine3
                                        objSOPReturn.SOPDocDelAddress.AddressLine4 = strAddressLine4
                                        objSOPReturn.SOPDocDelAddress.PostCode = strPostCode

                                        ' Header tax code
                                        If intTaxCode <> 999 Then
                                            ' Looked up from the integer code read from the
                                            ' header. Every value other than 999 is looked up.
                                            objSOPReturn.SOPDocDelAddress.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(intTaxCode)
                                        End If

                                        If Not strCountryCode = "" Then
                                            ' An unknown country code leaves the delivery address
                                            ' country as it was.
                                            ctyCountry = CountryCodeFactory.Factory.Fetch(strCountryCode)
                                            If Not ctyCountry Is Nothing Then
                                                objSOPReturn.SOPDocDelAddress.CountryCode = ctyCountry
                                                ' The country name is copied from the found code
                                                ' record, not from the spreadsheet.
                                                objSOPReturn.SOPDocDelAddress.Country = ctyCountry.Name
                                            End If

                                        End If
                                    End If

                                    ' Returns with any invalid line are cancelled here, not
                                    ' confirmed or posted.
                                    If Not blnValidSOPOrderReturnLine = True Then
                                        ' Each bad line was already counted when it failed, so
                                        ' cancelling here adds no further error.
                                        objSOPReturn.Cancel()
                                        WriteLog("Sales Order Return cancelled", "Yes", "SalesOrderReturns", "ERROR", strInvoiceRef, "")
                                    Else
                                        ' Reached only when no detail row marked the return
                                        ' invalid, which includes a return with no detail rows.
                                        WriteLog("Post Sales Order Returns transaction started", "No", "SalesOrderReturns", "INFO", strInvoiceRef, "")
                                        Try
                                            ' Confirm runs before Post, and the same past
                                            ' delivery date warning flag is passed to both.
                                            objSOPReturn.Confirm(blnWarnDelInPast)
                                            ' blnWarnDelInPast is True throughout this method, so
                                            ' the same flag goes to both calls.
                                            objSOPReturn.Post(blnWarnDelInPast)
                                            ' The SUCCESS entry is written only after Post has
                                            ' returned.
                                            WriteLog("Sales Order Returns " & strAccountRef & " / " & strInvoiceRef & " posted to Sage ", "No", "SalesOrderReturns", "SUCCESS", strInvoiceRef, "")
                                            txtMessage.Text = "Sales Order Returns " & strAccountRef & " " & strInvoiceRef & " posted to Sage"
                                            ' The return level warnings registered before the
                                            ' customer was set are released here, after Confirm
                                            ' and Post have both succeeded.
                                            Sage.Accounting.Application.AllowableWarnings.Delete(objSOPReturn, GetType(Sage.Accounting.Exceptions.Ex21190Exception))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(objSOPReturn, GetType(Sage.Accounting.Exceptions.CustomerHasExceededCreditLimitException))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(objSOPReturn, GetType(Sage.Accounting.Exceptions.Ex20301Exception))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(objSOPReturn, GetType(Sage.Accounting.Exceptions.DeliveryDateIsEarlierThanOrderDateException))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(objSOPReturn, GetType(Sage.Accounting.Exceptions.DeliveryDateIsInThePastException))

                                        Catch ex As Exception
                                            ' A failed confirm or post is logged with the Sage
                                            ' message, counted and the return cancelled. The loop
                                            ' then moves to the next header.
                                            WriteLog("Sales Order Returns " & strAccountRef & " / " & strInvoiceRef & " commit failed " & ex.Message, "Yes", "SalesOrderReturns", "FAIL", strInvoiceRef, "")
                                            ' The status box shows only that the commit failed;
                                            ' the Sage message is in the log entry above.
                                            txtMessage.Text = "Sales Order Returns " & strAccountRef & " " & strInvoiceRef & " commit failed"
                                            intError += 1
                                            ' Cancel runs on the return that failed to confirm or
                                            ' post. The error count rises by one, whatever the
                                            ' failure.
                                            objSOPReturn.Cancel()
                                        End Try
                                    End If
                                End If
                            End If
                            ' Counts every header taken up under the limit, posted or not. For
                            ' example, with LoadLimit 5 and 8 valid headers, the first 5 are
                            ' tried. The other 3 are read and skipped without a log entry or
                            ' error.
                            intLoadCount = intLoadCount + 1
                        End If
                    Else
                        intError = intError + 1
                        ' The raw cells are logged, since any of InvRef, AccountRef or Date may be
                        ' the missing one.
                        WriteLog("On InvRef " & dtrHeader("InvRef") & " Customer " & dtrHeader("AccountRef") & " InvRef, AccountRef or Date missing, return cannot be processed.", "Yes", "SalesOrderReturns", "ERROR", "", "")
                    End If
                    ' Lets the form repaint between headers so txtMessage updates show while
                    ' the load runs.
                    System.Windows.Forms.Application.DoEvents()
                Loop
                ' The reader and command are released once all header rows have been read.
                dtrHeader.Close()
                cmdHeader.Dispose()
            End If
            ' Any error counted during the run changes the final message and asks the user to
            ' check the log.
            If intError > 0 Then
                ' The total sums every counted failure in the run. For example, one unknown
                ' customer plus two bad lines on another return gives 3.
                WriteLog("Finished loading Sales Order Returns To Sage with " & intError.ToString & " errors.", "Yes", "SalesOrderReturns", "ERROR", "", "")
                txtMessage.Text = "Finished loading Sales Order Returns To Sage with " & intError.ToString & " errors. Check log file."
            Else
                ' Reached only when no failure was counted. Nominal code misses and analysis write
                ' failures can still appear in the log.
                WriteLog("Finished loading Sales Order Returns To Sage", "No", "SalesOrderReturns", "INFO", "", "")
                txtMessage.Text = "Finished loading Sales Order Returns To Sage"
            End If
        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            ' Catches Sage exceptions that escape the handlers for a single return, for example
            ' from Update or Lock. The run ends there, and later headers are left unread. This
            ' more specific type is listed first so it matches before the general Exception.
            WriteLog("Finished loading Sales Order Returns To Sage with errors" & ex.Message, "Yes", "SalesOrderReturns", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Order Returns To Sage with errors "
        Catch ex As Exception
            ' Any other exception ends the run here. The status text is the same as for Sage
            ' exceptions; the detail is only in the log.
            WriteLog("Finished loading Sales Order Returns To Sage with errors, .Net Error: " & ex.Message, "Yes", "SalesOrderReturns", "ERRO", "", "")
            txtMessage.Text = "Finished loading Sales Order Returns To Sage with errors "
        End Try

        ' Collecting, waiting for finalizers, then collecting again also reclaims objects that
        ' were only released by their finalizers.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        ' This second wait lets finalizers queued by the second collection finish before the
        ' method returns.
        GC.WaitForPendingFinalizers()
    End Sub

End Class
