' Reads invoice header rows and their lines from spreadsheet queries and turns each complete
' header into a sales order invoice in the accounting system. The invoice is confirmed and posted
' only when every line loads. UploadProductInvoicesToSage walks a header reader. For each accepted
' row it saves and locks a new invoice, then opens a second reader for that invoice's lines. It
' adds one stock item line per line row after checking the product, warehouse, nominal code,
' price, discount and tax code. A failed line cancels the invoice, and a shared error count, log
' entries and the form's message box report the outcome of the run, which handles at most
' LoadLimit accepted rows.
Imports Sage.Accounting.Common
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.VAT
Imports Sage.Accounting.TaxModule.TaxCodeFactory
Imports Sage.Accounting
Imports Sage.Accounting.Reports
Imports Sage.Accounting.SalesLedger.CustomerReceiptFactory
Imports Sage.Accounting.PurchaseLedger.SupplierPaymentFactory
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Stock.StockItemFactory
Imports Sage.Accounting.StockModule
Imports Sage.Accounting.OptionalModules.Analysis
Imports Sage.Accounting.SystemManager.AnalysisCodeFactory
Imports Sage.Accounting.SystemManager
Imports Sage.ObjectStore
Imports Sage.Accounting.SaleOrdProc
Imports Sage.Accounting.SOP
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Stock.Views


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The method takes no parameters and returns nothing; results appear only as posted invoices,
    ''' WriteLog entries and txtMessage.Text. An exception that no inner Try catches ends the whole
    ''' run at that row, so later header rows are not read.
    ''' </summary>
    Public Sub UploadProductInvoicesToSage()

        '=====================Product Invoice Section ============================

        Dim strAccount As String = ""
        ' These variables are declared once for the whole run and reused for every header row and
        ' line, so each field read below assigns its variable on both the null branch and the
        ' value branch to keep one row's data from carrying into the next.
        Dim custOrderNo As String = ""
        Dim ProductInvoiceFound As Boolean = False
        Dim GetExcelDataSucceeded As Boolean = False
        Dim productInvoiceHeaderloaded As Boolean = False
        Dim ProductInvoiceLinesloaded As Boolean = False
        Dim strTransref As String
        Dim strSiteRef As String
        Dim strDescription As String
        Dim nomCode As String
        Dim costCentre As String
        Dim dept As String
        Dim PickingListComment As String
        Dim DespatchNoteComment As String
        Dim Analysis1 As String
        Dim Analysis2 As String
        Dim Analysis3 As String
        Dim Analysis4 As String
        Dim Analysis5 As String
        Dim Analysis6 As String
        Dim DeliveryTaxCode As Integer
        Dim DeliveryPostalName As String = ""
        Dim DeliveryLine1 As String = ""
        Dim DeliveryLine2 As String = ""
        Dim DeliveryLine3 As String = ""
        Dim DeliveryLine4 As String = ""
        Dim DeliveryPostCode As String = ""
        Dim DeliveryCountryCode As String = ""
        Dim InvDate As Date
        Dim DateRequested As Date
        Dim DatePromised As Date
        Dim Discountvalue As Double
        Dim lineNominalCodesValid As Boolean = False
        Dim sqlDataReaderInvoice As System.Data.OleDb.OleDbDataReader
        Dim SOPInvoice As Sage.Accounting.SOP.SOPInvoiceOrder = Nothing
        Dim StockItem As Sage.Accounting.Stock.StockItem
        Dim StockItemCollection As New Sage.Accounting.Stock.StockItems
        ' The three flags are passed unchanged to Confirm and Post at the end of each invoice and
        ' stay True for every invoice in the run.
        Dim Recalculate As Boolean = True
        Dim ConfirmRecalculateQuantities As Boolean = True
        Dim PostCalculate As Boolean = True


        Try

            WriteLog("Starting Loading Product Invoices To Sage", "No", "ProductInvoices", "INFO", "", "")

            ' ErrorCount totals failures for the final message, while Counter counts header rows
            ' accepted for processing and is compared against LoadLimit.
            Dim ErrorCount As Integer = 0
            Dim Counter As Integer = 0
            Dim warningType As System.Type


            ' Each row from this command is one invoice header, read by column name (InvRef,
            ' AccountRef, Date, the delivery fields and so on).
            Dim sqlCommand As OleDb.OleDbCommand = ExcelInvHeaderConnection()
            Dim sqlDataReader As System.Data.OleDb.OleDbDataReader = sqlCommand.ExecuteReader()
            ' An empty header result skips the loop and goes straight to closing the reader and
            ' reporting, which with ErrorCount at 0 gives the plain finished message.
            If sqlDataReader.HasRows = True Then

                ' ProductInvoiceFound is reset to True for each row and cleared by any missing
                ' required field, so it reflects only the current row.
                While sqlDataReader.Read

                    'get data from excel fields for invoice header
                    ProductInvoiceFound = True

                    ' A row is processed only when InvRef, AccountRef and Date are all present.
                    ' Otherwise it is skipped, logged and counted as an error.
                    If sqlDataReader("InvRef") Is System.DBNull.Value Then
                        ProductInvoiceFound = False
                    Else
                        strTransref = sqlDataReader("InvRef")
                    End If

                    ' A missing order number becomes an empty string, which is still written to
                    ' CustomerDocumentNo on the invoice.
                    If sqlDataReader("CustOrderNo") Is System.DBNull.Value Then
                        custOrderNo = ""
                    Else
                        custOrderNo = sqlDataReader("CustOrderNo")
                    End If

                    ' Each delivery field falls back to an empty string so the later concatenation
                    ' test can tell whether any delivery address was supplied at all.
                    If sqlDataReader("DelName") Is System.DBNull.Value Then
                        DeliveryPostalName = ""
                    Else
                        DeliveryPostalName = sqlDataReader("DelName")
                    End If

                    If sqlDataReader("DelAdd1") Is System.DBNull.Value Then
                        DeliveryLine1 = ""
                    Else
                        DeliveryLine1 = sqlDataReader("DelAdd1")
                    End If

                    If sqlDataReader("DelAdd2") Is System.DBNull.Value Then
                        DeliveryLine2 = ""
                    Else
                        DeliveryLine2 = sqlDataReader("DelAdd2")
                    End If

                    If sqlDataReader("DelAdd3") Is System.DBNull.Value Then
                        DeliveryLine3 = ""
                    Else
                        DeliveryLine3 = sqlDataReader("DelAdd3")
                    End If

                    If sqlDataReader("DelAdd4") Is System.DBNull.Value Then
                        DeliveryLine4 = ""
                    Else
                        DeliveryLine4 = sqlDataReader("DelAdd4")
                    End If

                    If sqlDataReader("DelPostCode") Is System.DBNull.Value Then
                        DeliveryPostCode = ""
                    Else
                        DeliveryPostCode = sqlDataReader("DelPostCode")
                    End If

                    If sqlDataReader("DelCountryCode") Is System.DBNull.Value Then
                        DeliveryCountryCode = ""
                    Else
                        DeliveryCountryCode = sqlDataReader("DelCountryCode")
                    End If

                    ' 999 marks a missing delivery tax code; the delivery address block sets a tax
                    ' code only when the value differs from 999. A non-numeric cell here fails its
                    ' implicit conversion with no inner Try around it, so it ends the whole run.
                    If sqlDataReader("DelTaxCode") Is System.DBNull.Value Then
                        DeliveryTaxCode = 999
                    Else
                        DeliveryTaxCode = sqlDataReader("DelTaxCode")
                    End If

                    ' Or evaluates both tests; a DBNull value's ToString gives an empty string, so
                    ' an AccountRef that is null or empty text both reject the row.
                    If sqlDataReader("AccountRef") Is System.DBNull.Value Or sqlDataReader("AccountRef").ToString = "" Then ProductInvoiceFound = False

                    If sqlDataReader("Date") Is System.DBNull.Value Then
                        ProductInvoiceFound = False
                    End If

                    ' A null Date has already rejected the row above, so the Today fallback on
                    ' this branch never reaches an invoice; the one that matters is in the Catch,
                    ' where a cell that cannot convert to a Date becomes today and the row is
                    ' still processed.
                    If sqlDataReader("Date") Is System.DBNull.Value Then
                        InvDate = Date.Today
                    Else
                        Try
                            InvDate = sqlDataReader("Date")
                        Catch ex As Exception
                            InvDate = Date.Today
                        End Try

                    End If

                    ' Dates cascade: a missing or unreadable DateRequested takes the invoice date,
                    ' and a missing or unreadable DatePromised takes DateRequested, so a row
                    ' giving only Date ends up with all three equal.
                    If sqlDataReader("DateRequested") Is System.DBNull.Value Then
                        DateRequested = InvDate
                    Else
                        Try
                            DateRequested = sqlDataReader("DateRequested")
                        Catch ex As Exception
                            DateRequested = InvDate
                        End Try

                    End If

                    If sqlDataReader("DatePromised") Is System.DBNull.Value Then
                        DatePromised = DateRequested
                    Else
                        Try
                            DatePromised = sqlDataReader("DatePromised")
                        Catch ex As Exception
                            DatePromised = DateRequested
                        End Try

                    End If

                    ' OrderDiscount is later applied as a percentage of the whole document, so a
                    ' cell of 5 gives a 5 percent discount; a missing or non-numeric cell gives 0.
                    If sqlDataReader("OrderDiscount") Is System.DBNull.Value Then
                        Discountvalue = 0
                    Else
                        Try
                            Discountvalue = sqlDataReader("OrderDiscount")
                        Catch ex As Exception
                            Discountvalue = 0
                        End Try

                    End If

                    ' Rows that pass the check but arrive after Counter reaches LoadLimit match
                    ' neither branch, so they are skipped with no log entry or error count.
                    ' Example: with LoadLimit 10, the eleventh complete row and every later one is
                    ' passed over, while incomplete rows are still logged and counted.
                    If ProductInvoiceFound = True AndAlso Counter < LoadLimit Then
                        ' Example: a 35-character InvRef is cut to its first 30 characters, and
                        ' that shorter value is used in every log entry and to select the
                        ' invoice's lines.
                        strTransref = Strings.Left(Convert.ToString(sqlDataReader.Item("InvRef")), 30)
                        strAccount = sqlDataReader("AccountRef")
                        ' A fresh invoice object is created for every accepted row, even when the
                        ' customer lookup that follows returns Nothing.
                        SOPInvoice = New SOPInvoiceOrder
                        ' The account is passed to Fetch exactly as read, without trimming; a
                        ' Nothing result takes the "does not exist" branch below.
                        Dim Customer As Sage.Accounting.SalesLedger.Customer = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch(strAccount)
                        ' These warning types are registered as allowable for this invoice before
                        ' its customer and dates are set; the same types are deleted again only
                        ' after a successful post.
                        Sage.Accounting.Application.AllowableWarnings.Add(SOPInvoice, GetType(CustomerHasExceededCreditLimitException))
                        Sage.Accounting.Application.AllowableWarnings.Add(SOPInvoice, GetType(Ex20301Exception))
                        Sage.Accounting.Application.AllowableWarnings.Add(SOPInvoice, GetType(Ex20302Exception))
                        Sage.Accounting.Application.AllowableWarnings.Add(SOPInvoice, GetType(CustomerOnHoldException))
                        Sage.Accounting.Application.AllowableWarnings.Add(SOPInvoice, GetType(DeliveryDateIsEarlierThanOrderDateException))
                        Sage.Accounting.Application.AllowableWarnings.Add(SOPInvoice, GetType(DeliveryDateIsInThePastException))

                        If Customer IsNot Nothing Then
                            ' Any exception while filling the header is caught; Customer.OnHold
                            ' only chooses which message is logged, and either way the header is
                            ' marked not loaded and counted as one error.
                            Try
                                SOPInvoice.Customer = Customer
                                SOPInvoice.DocumentDate = InvDate
                                SOPInvoice.RequestedDeliveryDate = DateRequested
                                SOPInvoice.PromisedDeliveryDate = DatePromised
                                ' The discount type is set to Percentage before the value, so
                                ' Discountvalue is taken as a percentage rather than an amount.
                                SOPInvoice.DiscountOrSurchargeType = PriceBook.DiscountOrSurchargeTypeEnum.Percentage
                                SOPInvoice.DocumentDiscountPercentValue = Discountvalue
                                SOPInvoice.CustomerDocumentNo = custOrderNo
                                productInvoiceHeaderloaded = True
                            Catch ex As Exception
                                If Customer.OnHold Then
                                    WriteLog("On InvRef " & strTransref & " Customer " & sqlDataReader("AccountRef") & "  is on hold, invoice cannot be processed.", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                Else
                                    WriteLog("On InvRef " & strTransref & " there is a problem with Customer " & sqlDataReader("AccountRef") & ", invoice cannot be processed.", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                End If
                                productInvoiceHeaderloaded = False
                                ErrorCount = ErrorCount + 1
                            End Try

                        Else
                            ErrorCount = ErrorCount + 1
                            productInvoiceHeaderloaded = False
                            WriteLog("On InvRef " & strTransref & " Customer " & sqlDataReader("AccountRef") & "  does not exist, invoice cannot be processed.", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                        End If

                        'Create new order line
                        If productInvoiceHeaderloaded = True Then

                            'get the lines for existing invoice
                            SOPInvoice.Update()
                            ' The header has just been saved with Update and is now locked, so
                            ' lines are attached to a stored invoice; every later failure path for
                            ' this invoice calls Cancel on it.
                            Sage.Accounting.Application.Lock(SOPInvoice)
                            ' The line query is built from the truncated reference together with
                            ' the account, so lines are selected per invoice and customer.
                            Dim sqlCommand2 As OleDb.OleDbCommand = ExcelInvDetailConnection(strTransref, strAccount)

                            'initialise sql data reader
                            Try
                                ' Only opening the reader is guarded here; errors while reading
                                ' individual line cells are handled inside the line loop.
                                sqlDataReaderInvoice = sqlCommand2.ExecuteReader()
                                GetExcelDataSucceeded = True
                            Catch ex As Exception
                                ' When the line query fails, no line is read, and the saved
                                ' invoice is cancelled and counted as an error.
                                GetExcelDataSucceeded = False
                                ErrorCount = ErrorCount + 1
                                SOPInvoice.Cancel()
                                WriteLog("Product Invoice " & strTransref & " Error getting data from Excel - numeric format ", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                txtMessage.Text = "Product Invoice " & strTransref & " Error getting data from Excel - numeric format"
                            End Try

                            ' ProductInvoiceLinesloaded starts True for each invoice and is only
                            ' cleared inside the line loop, so one failed line stops Confirm and
                            ' Post even if every other line is added. An invoice whose line query
                            ' returns no rows keeps the flag True and goes on to Confirm with no
                            ' lines.
                            If GetExcelDataSucceeded = True Then
                                ProductInvoiceLinesloaded = True

                                'we have a valid invoice and can resume loading lines.
                                'using a datareader only lets you read in fwd direction.

                                While sqlDataReaderInvoice.Read()  'keep reading until nothing left

                                    'validate data types before attempting transfer. if fails, then error the
                                    'record and log for later correction in sage
                                    If (sqlDataReaderInvoice("TaxCode") Is System.DBNull.Value) Then  'spreadsheet is missing TaxCode so cancel transaction
                                        ' A missing TaxCode clears the flag, counts an error,
                                        ' cancels the invoice and skips the rest of the line.
                                        WriteLog("Error loading Product Invoice To Sage - missing TaxCode", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                        txtMessage.Text = "Error loading Product Invoice To Sage - missing TaxCode"
                                        ProductInvoiceLinesloaded = False
                                        ErrorCount = ErrorCount + 1
                                        SOPInvoice.Cancel()
                                        ' Later lines are still read and processed, but the
                                        ' cleared flag keeps this invoice from being posted.
                                        Continue While
                                    End If

                                    If sqlDataReaderInvoice("Description") Is System.DBNull.Value Then
                                        strDescription = ""
                                    Else
                                        ' Text is cut to 60 characters, and the two comments below
                                        ' to 160. A 75-character description keeps its first
                                        ' 60; shorter values pass unchanged.
                                        strDescription = Strings.Left(sqlDataReaderInvoice("Description"), 60)
                                    End If

                                    If sqlDataReaderInvoice("PickingListComment") Is System.DBNull.Value Then
                                        PickingListComment = ""
                                    Else
                                        PickingListComment = Strings.Left(sqlDataReaderInvoice("PickingListComment"), 160)
                                    End If

                                    If sqlDataReaderInvoice("DespatchNoteComment") Is System.DBNull.Value Then
                                        DespatchNoteComment = ""
                                    Else
                                        DespatchNoteComment = Strings.Left(sqlDataReaderInvoice("DespatchNoteComment"), 160)
                                    End If

                                    If sqlDataReaderInvoice("Analysis1") Is System.DBNull.Value Then
                                        Analysis1 = ""
                                    Else
                                        ' Each analysis code keeps at most 60 characters and is
                                        ' written to the line whether or not the user may override
                                        ' prices.
                                        Analysis1 = Strings.Left(sqlDataReaderInvoice("Analysis1"), 60)
                                    End If

                                    If sqlDataReaderInvoice("Analysis2") Is System.DBNull.Value Then
                                        Analysis2 = ""
                                    Else
                                        Analysis2 = Strings.Left(sqlDataReaderInvoice("Analysis2"), 60)
                                    End If

                                    If sqlDataReaderInvoice("Analysis3") Is System.DBNull.Value Then
                                        Analysis3 = ""
                                    Else
                                        Analysis3 = Strings.Left(sqlDataReaderInvoice("Analysis3"), 60)
                                    End If

                                    If sqlDataReaderInvoice("Analysis4") Is System.DBNull.Value Then
                                        Analysis4 = ""
                                    Else
                                        Analysis4 = Strings.Left(sqlDataReaderInvoice("Analysis4"), 60)
                                    End If

                                    If sqlDataReaderInvoice("Analysis5") Is System.DBNull.Value Then
                                        Analysis5 = ""
                                    Else
                                        Analysis5 = Strings.Left(sqlDataReaderInvoice("Analysis5"), 60)
                                    End If

                                    If sqlDataReaderInvoice("Analysis6") Is System.DBNull.Value Then
                                        Analysis6 = ""
                                    Else
                                        Analysis6 = Strings.Left(sqlDataReaderInvoice("Analysis6"), 60)
                                    End If

                                    If sqlDataReaderInvoice("NomCode") Is System.DBNull.Value Then
                                        nomCode = ""
                                    Else
                                        ' Codes are cut to 8 characters before trimming, so
                                        ' leading spaces count toward the 8. Example: "  4000   "
                                        ' is cut to "  4000  " and trimmed to "4000", while "
                                        ' 12345678" becomes "  123456" and then "123456", losing
                                        ' its last two digits.
                                        nomCode = Trim(Strings.Left(sqlDataReaderInvoice("NomCode"), 8))
                                    End If

                                    If sqlDataReaderInvoice("CostCentre") Is System.DBNull.Value Then
                                        costCentre = ""
                                    Else
                                        costCentre = Trim(Strings.Left(sqlDataReaderInvoice("CostCentre"), 8))
                                    End If

                                    If sqlDataReaderInvoice("Dept") Is System.DBNull.Value Then
                                        dept = ""
                                    Else
                                        dept = Trim(Strings.Left(sqlDataReaderInvoice("Dept"), 8))
                                    End If


                                    ' salesTransSpec is only used when lineNominalCodesValid is
                                    ' True. That flag is set on every line and becomes True only
                                    ' after a successful fetch, so a stale value from an earlier
                                    ' line is never applied.
                                    Dim salesTransSpec As Sage.Accounting.Common.NominalSpecification
                                    Try
                                        ' A nominal specification that cannot be created or
                                        ' fetched only logs an error and leaves the flag False; it
                                        ' never fails the line, which is then added without this
                                        ' specification.
                                        salesTransSpec = NominalSpecificationFactory.Factory.CreateNew(nomCode, costCentre, dept)


                                        If NominalCodeFactory.Factory.Fetch(salesTransSpec) IsNot Nothing Then
                                            lineNominalCodesValid = True
                                        Else
                                            WriteLog("Nominal code supplied does not exist - ignored (" & nomCode & "/" & costCentre & "/" & dept & ")", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                            lineNominalCodesValid = False
                                        End If
                                    Catch ex As Exception
                                        WriteLog("Nominal code supplied does not exist - ignored (" & nomCode & "/" & costCentre & "/" & dept & ")", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                        lineNominalCodesValid = False
                                    End Try

                                    Try
                                        ' StockItemCollection is created once for the whole run. A
                                        ' product code whose lookup throws is treated like one
                                        ' returning Nothing and goes to the "Product not found"
                                        ' branch, which cancels the invoice.
                                        StockItem = StockItemCollection.Item(Trim(sqlDataReaderInvoice("Product")))
                                    Catch ex As Exception
                                        StockItem = Nothing
                                    End Try
                                    ' Convert.ToString turns a null WH cell into an empty string
                                    ' instead of throwing.
                                    strSiteRef = Trim(Convert.ToString(sqlDataReaderInvoice("WH")))

                                    If StockItem IsNot Nothing Then
                                        Dim views As WarehouseStockItemViews = New WarehouseStockItemViews()

                                        ' The query filters warehouse stock records by this item
                                        ' and by warehouse name, so the item must be held in the
                                        ' named warehouse for the line to be built.
                                        views.Query.Filters.Add(New Filter("Item", StockItem.Item))
                                        views.Query.Filters.Add(New Filter("[Warehouse].[Name]", strSiteRef))
                                        views.Query.Find()

                                        Dim view As WarehouseStockItemView = Nothing
                                        ' The loop body is empty: it only leaves view on the last
                                        ' record returned, or Nothing when the query finds none.
                                        ' That result decides between building the line and the
                                        ' "Bad WH/Product" error.
                                        For Each view In views
                                        Next

                                        If view IsNot Nothing Then
                                            ' The line is bound to the saved invoice before any of
                                            ' its values are set.
                                            Dim orderLine As New Sage.Accounting.SOP.SOPStandardItemLine
                                            orderLine.SOPOrderReturn = SOPInvoice
                                            Try
                                                orderLine.Item = StockItem

                                                'Note that if the user fails to specify a valid nominal code, value will be null - error will be generated
                                                Try
                                                    ' The specification is applied only when it was
                                                    ' fetched successfully for this same line; an
                                                    ' invalid code leaves the line's nominal untouched,
                                                    ' and a failure in the setter is logged without
                                                    ' failing the line.
                                                    If lineNominalCodesValid Then
                                                        orderLine.NominalSpecification = salesTransSpec
                                                        WriteLog("Nominal found : " & salesTransSpec.Reference & " / " & salesTransSpec.Department & " / " & salesTransSpec.CostCentre, "No", "ProductInvoices", "INFO", strTransref, "")
                                                    End If
                                                Catch ex As Exception
                                                    WriteLog("Error setting Nominal Specification. Default used.", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                                End Try

                                                ' The warehouse holding found by the query ties the
                                                ' line to that warehouse.
                                                orderLine.WarehouseItem = view.WarehouseItem

                                                'ignore warning for insufficient stock
                                                warningType = GetType(Ex21123Exception)
                                                ' These stock-shortage warnings are allowed only on
                                                ' this line and are removed again in the Finally
                                                ' block, whether the line was added or failed.
                                                Sage.Accounting.Application.AllowableWarnings.Add(orderLine, warningType)
                                                warningType = GetType(StockItemHoldingInsufficientException)
                                                Sage.Accounting.Application.AllowableWarnings.Add(orderLine, warningType)

                                                '' with the introduction of unit of sales only being 1 for reconstituted items there is no need to have the multiply by conversion factor
                                                orderLine.LineQuantity = CDbl(sqlDataReaderInvoice("Qty"))

                                                If strDescription <> "" Then 'if description supplied update, otherwise default from stock
                                                    orderLine.ItemDescription = strDescription
                                                End If


                                                ' The sheet's price, discount and tax code are
                                                ' applied only when the user may override prices and
                                                ' discounts. Otherwise the line is still built and
                                                ' added without them, keeping its comments and
                                                ' analysis codes.
                                                If SOPInvoice.SOPUserPermission.OverridePricesDiscounts = True Then


                                                    warningType = GetType(Ex20319Exception) 'suppress warning if price outside selling price range
                                                    Sage.Accounting.Application.AllowableWarnings.Add(orderLine, warningType)
                                                    ' The best price is evaluated for every line in this
                                                    ' branch but used only when UnitPrice is empty. The
                                                    ' stock unit serves as both pricing and trading
                                                    ' unit, with its MultipleOfBaseUnit passed for both
                                                    ' multiples, and the customer's account currency is
                                                    ' the trading currency.
                                                    Dim pricePicker As New PriceBook.BestPricePicker()
                                                    pricePicker.Customer = Customer
                                                    pricePicker.StockItem = StockItem
                                                    pricePicker.Quantity = orderLine.LineQuantity
                                                    Dim stockUnit As StockItemUnit = StockItem.StockUnitOfMeasure.StockItemUnit
                                                    pricePicker.StockUnitMultiple = stockUnit.MultipleOfBaseUnit
                                                    pricePicker.PricingUnit = stockUnit
                                                    pricePicker.TradingUnitMultiple = stockUnit.MultipleOfBaseUnit
                                                    pricePicker.TradingCurrency = Customer.CustomerAccount.Currency
                                                    Dim bestInvoicePriceAndDiscount As PriceBook.PriceProfile = pricePicker.Evaluate()
                                                    Dim lineTaxCode As Sage.Accounting.TaxModule.TaxCode

                                                    'Use default price if spreadsheet price empty
                                                    Try
                                                        ' A convertible UnitPrice, such as 12.5, becomes the
                                                        ' unit selling price as given; a null cell takes the
                                                        ' picker's price instead.
                                                        If sqlDataReaderInvoice("UnitPrice") Is System.DBNull.Value Or sqlDataReaderInvoice("UnitPrice") = "" Then
                                                            orderLine.UnitSellingPrice = bestInvoicePriceAndDiscount.Price
                                                            Console.WriteLine("No UnitPrice provided so best customer price used : " & bestInvoicePriceAndDiscount.Price.ToString())
                                                        Else
                                                            orderLine.UnitSellingPrice = CDbl(sqlDataReaderInvoice("UnitPrice"))
                                                        End If

                                                    Catch
                                                        ' This retry drops the test against "", because
                                                        ' comparing a numeric cell with "" can throw before
                                                        ' any price is set. A failure in the retry is
                                                        ' passed on and fails the line.
                                                        Try
                                                            If sqlDataReaderInvoice("UnitPrice") Is System.DBNull.Value Then
                                                                orderLine.UnitSellingPrice = bestInvoicePriceAndDiscount.Price
                                                                Console.WriteLine("No UnitPrice provided so best customer price used : " & bestInvoicePriceAndDiscount.Price.ToString())
                                                            Else
                                                                orderLine.UnitSellingPrice = CDbl(sqlDataReaderInvoice("UnitPrice"))
                                                            End If

                                                        Catch
                                                            Throw
                                                        End Try
                                                    End Try


                                                    ' This warning is allowed for the line before the
                                                    ' discount is set and removed again in the Finally
                                                    ' block.
                                                    warningType = GetType(Ex20320Exception) 'suppress warning if price outside selling price range
                                                    Sage.Accounting.Application.AllowableWarnings.Add(orderLine, warningType)

                                                    Try
                                                        ' The empty Then branch skips null or blank cells. A
                                                        ' present cell sets the discount only when non-zero,
                                                        ' so 0 leaves the line's unit discount untouched
                                                        ' while 2.5 sets UnitDiscountValue to 2.5.
                                                        If sqlDataReaderInvoice("DiscountAmount") Is System.DBNull.Value Or sqlDataReaderInvoice("DiscountAmount") = "" Then
                                                        Else
                                                            If sqlDataReaderInvoice("DiscountAmount") <> 0 Then
                                                                orderLine.UnitDiscountValue = sqlDataReaderInvoice("DiscountAmount")
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        ' Same retry pattern as the price: the second
                                                        ' attempt skips the "" test, and any further failure
                                                        ' is passed on and fails the line.
                                                        Try
                                                            If sqlDataReaderInvoice("DiscountAmount") Is System.DBNull.Value Then
                                                            Else
                                                                If sqlDataReaderInvoice("DiscountAmount") <> 0 Then
                                                                    orderLine.UnitDiscountValue = sqlDataReaderInvoice("DiscountAmount")
                                                                End If
                                                            End If
                                                        Catch ex2 As Exception
                                                            Throw
                                                        End Try
                                                    End Try



                                                    ' TaxCode is known not to be null here because such
                                                    ' lines were skipped earlier. Trimmed text that CInt
                                                    ' cannot convert throws and fails the line, while a
                                                    ' numeric code with no match returns Nothing and
                                                    ' leaves the line's tax code unchanged.
                                                    lineTaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(sqlDataReaderInvoice("TaxCode"))))
                                                    If lineTaxCode IsNot Nothing Then
                                                        orderLine.TaxCode = lineTaxCode
                                                    End If

                                                Else

                                                    ' This path neither raises ErrorCount nor clears
                                                    ' ProductInvoiceLinesloaded, so the invoice can
                                                    ' still be confirmed and posted.
                                                    WriteLog("User does not have permission to override prices/discounts", "Yes", "ProductInvoices", "ERROR", "", "")

                                                End If


                                                ' Comments and analysis codes are applied whether or
                                                ' not the permission branch ran.
                                                orderLine.PickingListComment = PickingListComment
                                                orderLine.DespatchNoteComment = DespatchNoteComment

                                                'update analysis codes for item line
                                                orderLine.AnalysisCode1 = Analysis1
                                                orderLine.AnalysisCode2 = Analysis2
                                                orderLine.AnalysisCode3 = Analysis3
                                                orderLine.AnalysisCode4 = Analysis4
                                                orderLine.AnalysisCode5 = Analysis5
                                                orderLine.AnalysisCode6 = Analysis6
                                                'NOTE that values vat values are determined by TaxCode entry and line value
                                                '     changing qty or UP will reprice javascript-style and calc trans vat

                                                'add the line to the order
                                                SOPInvoice.Lines.Add(orderLine)
                                                ' After the Finally runs, this skips the "Bad
                                                ' WH/Product" block below, so that block is reached
                                                ' only when no warehouse record was found.
                                                Continue While

                                            Catch ex As Exception
                                                ' A cell that cannot be read (Qty, UnitPrice,
                                                ' DiscountAmount or TaxCode) fails the line: the
                                                ' invoice is cancelled and counted, and the next line
                                                ' is read.
                                                ProductInvoiceLinesloaded = False
                                                ErrorCount = ErrorCount + 1
                                                ' Convert.ToString keeps a null Product cell from
                                                ' throwing while this handler builds its message.
                                                WriteLog("Product Invoice " & strAccount & " / " & strTransref & "  - line for " & Trim(Convert.ToString(sqlDataReaderInvoice("Product"))) & " cannot be loaded: " & ex.Message, "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                                SOPInvoice.Cancel()
                                                Continue While

                                            Finally
                                                ' IsAllowed is checked before each Delete because
                                                ' the two price warnings are added only under the
                                                ' override permission, and a line can fail before
                                                ' any of the four warnings was added.
                                                warningType = GetType(Ex21123Exception)
                                                If Sage.Accounting.Application.AllowableWarnings.IsAllowed(orderLine, warningType) Then
                                                    Sage.Accounting.Application.AllowableWarnings.Delete(orderLine, warningType)
                                                End If
                                                warningType = GetType(StockItemHoldingInsufficientException)
                                                If Sage.Accounting.Application.AllowableWarnings.IsAllowed(orderLine, warningType) Then
                                                    Sage.Accounting.Application.AllowableWarnings.Delete(orderLine, warningType)
                                                End If
                                                warningType = GetType(Ex20319Exception)
                                                If Sage.Accounting.Application.AllowableWarnings.IsAllowed(orderLine, warningType) Then
                                                    Sage.Accounting.Application.AllowableWarnings.Delete(orderLine, warningType)
                                                End If
                                                warningType = GetType(Ex20320Exception)
                                                If Sage.Accounting.Application.AllowableWarnings.IsAllowed(orderLine, warningType) Then
                                                    Sage.Accounting.Application.AllowableWarnings.Delete(orderLine, warningType)
                                                End If
                                            End Try
                                        End If
                                        ' Reached only when view is Nothing, since both the Try
                                        ' and its Catch end with Continue While. The invoice is
                                        ' cancelled and counted, but the loop goes on reading its
                                        ' remaining lines.
                                        ProductInvoiceLinesloaded = False
                                        ErrorCount = ErrorCount + 1
                                        WriteLog("Product Invoice " & strAccount & " / " & strTransref & "  - Bad WH/Product combination " & strSiteRef & "/" & Trim(sqlDataReaderInvoice("Product")) & " ", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                        SOPInvoice.Cancel()
                                        WriteLog("Invoice cancelled", "Yes", "ProductInvoices", "INFO", "", "")

                                    Else
                                        ' This branch covers both an unknown product code and a
                                        ' lookup that threw, since both leave StockItem as
                                        ' Nothing.
                                        ProductInvoiceLinesloaded = False
                                        ErrorCount = ErrorCount + 1
                                        WriteLog("Product Invoice " & strAccount & " / " & strTransref & "  - Product not found " & Trim(Convert.ToString(sqlDataReaderInvoice("Product"))) & " ", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                        SOPInvoice.Cancel()
                                        WriteLog("Invoice cancelled", "Yes", "ProductInvoices", "ERROR", strTransref, "")
                                    End If
                                End While

                                'we have finished reading the lines - close the dataset
                                sqlDataReaderInvoice.Close()
                                ' The line reader and its command are released after the last line
                                ' row, whether the invoice is still loadable or already cancelled.
                                sqlCommand2.Dispose()

                                'enter header info if data already entered
                                If Not ((DeliveryPostalName & DeliveryLine1 & DeliveryLine2 & DeliveryLine3 & DeliveryLine4 & DeliveryPostCode) = "") Then
                                    SOPInvoice.UseInvoiceAddress = False
                                    SOPInvoice.SOPDocDelAddress.PostalName = DeliveryPostalName
                                    SOPInvoice.SOPDocDelAddress.AddressLine1 = DeliveryLine1
                                    SOPInvoice.SOPDocDelAddress.AddressLine2 = DeliveryLine2
                                    SOPInvoice.SOPDocDelAddress.AddressLine3 = DeliveryLine3
                                    SOPInvoice.SOPDocDelAddress.AddressLine4 = DeliveryLine4
                                    SOPInvoice.SOPDocDelAddress.PostCode = DeliveryPostCode
                                    ' 999 is the marker assigned when DelTaxCode was null, so only
                                    ' a supplied code is looked up here.
                                    If DeliveryTaxCode <> 999 Then
                                        'javascript code ignores all other settings - just appears to use this value
                                        SOPInvoice.SOPDocDelAddress.TaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(DeliveryTaxCode)
                                    End If


                                    If DeliveryCountryCode <> "" Then
                                        ' An unknown country code is ignored; a found one sets
                                        ' both the code and its name on the delivery address.
                                        Dim delCountryCode As CountryCode = CountryCodeFactory.Factory.Fetch(DeliveryCountryCode)
                                        If Not delCountryCode Is Nothing Then
                                            SOPInvoice.SOPDocDelAddress.CountryCode = delCountryCode
                                            SOPInvoice.SOPDocDelAddress.Country = delCountryCode.Name
                                        End If
                                    End If

                                End If

                                'commit all transactions to be loaded
                                If ProductInvoiceLinesloaded Then
                                    ' Confirm runs before Post with the same flags. If either
                                    ' throws, the invoice is cancelled, counted and logged as
                                    ' FAIL, and the warning removals that follow Post are skipped.
                                    Try

                                        SOPInvoice.Confirm(Recalculate, ConfirmRecalculateQuantities, PostCalculate)
                                        SOPInvoice.Post(Recalculate, ConfirmRecalculateQuantities)
                                        'log file
                                        WriteLog("Product Invoice " & strAccount & " / " & strTransref & " uploaded to Sage ", "No", "ProductInvoices", "SUCCESS", strTransref, "")
                                        txtMessage.Text = "Product Invoice " & strAccount & " " & strTransref & " uploaded to Sage"
                                        ' The invoice-level allowable warnings are deleted only
                                        ' here, after a successful post.
                                        Sage.Accounting.Application.AllowableWarnings.Delete(SOPInvoice, GetType(Ex21190Exception))
                                        Sage.Accounting.Application.AllowableWarnings.Delete(SOPInvoice, GetType(CustomerHasExceededCreditLimitException))
                                        Sage.Accounting.Application.AllowableWarnings.Delete(SOPInvoice, GetType(Ex20301Exception))
                                        Sage.Accounting.Application.AllowableWarnings.Delete(SOPInvoice, GetType(Ex20302Exception))
                                        Sage.Accounting.Application.AllowableWarnings.Delete(SOPInvoice, GetType(CustomerOnHoldException))
                                        Sage.Accounting.Application.AllowableWarnings.Delete(SOPInvoice, GetType(DeliveryDateIsEarlierThanOrderDateException))
                                        Sage.Accounting.Application.AllowableWarnings.Delete(SOPInvoice, GetType(DeliveryDateIsInThePastException))
                                    Catch ex As Exception
                                        WriteLog("Product Invoice " & strAccount & " / " & strTransref & " commit failed " & ex.Message, "Yes", "ProductInvoices", "FAIL", strTransref, "")
                                        txtMessage.Text = "Product Invoice " & strAccount & " " & strTransref & " commit failed"
                                        ErrorCount = ErrorCount + 1
                                        SOPInvoice.Cancel()
                                        WriteLog("Product Invoice cancelled", "Yes", "ProductInvoices", "INFO", strTransref, "")
                                    End Try
                                End If

                            End If
                        End If
                        ' Counter rises once for each row that passed the header check, whether
                        ' its invoice posted or failed, so LoadLimit bounds attempted invoices
                        ' rather than successful ones.
                        Counter = Counter + 1
                    ElseIf ProductInvoiceFound = False Then
                        ErrorCount = ErrorCount + 1
                        ' Convert.ToString keeps null AccountRef or InvRef cells from throwing
                        ' while this message is built.
                        WriteLog("Product Invoice " & Convert.ToString(sqlDataReader("AccountRef")) & " / " & Convert.ToString(sqlDataReader("InvRef")) & "  - missing InvRef, AccountRef or Date, invoice cannot be processed.", "Yes", "ProductInvoices", "ERROR", "", "")
                    End If
                End While

            End If
            'we have finished reading the header info - close the dataset
            sqlDataReader.Close()
            sqlCommand.Dispose()

            ' ErrorCount covers incomplete header rows, customer, line, warehouse/product and commit
            ' failures across the whole run.
            If ErrorCount > 0 Then
                ' Any failed row or line gives an ERROR-level summary with the count; a run with
                ' no failures logs at INFO with the plain message.
                WriteLog("Finished loading Product Invoices To Sage with " & ErrorCount.ToString() & " errors.", "Yes", "ProductInvoices", "ERROR", "", "")
                txtMessage.Text = "Finished loading Product Invoices To Sage with " & ErrorCount.ToString() & " errors. Check log file."
            Else
                WriteLog("Finished loading Product Invoices To Sage", "No", "ProductInvoices", "INFO", "", "")
                txtMessage.Text = "Finished loading Product Invoices To Sage"
            End If

        Catch ex As Sage.Accounting.Exceptions.SageAccountingException
            ' Accounting-library exceptions and all other exceptions end the run the same way
            ' apart from the log text; ErrorCount is not reported in either case.
            WriteLog("Finished loading Product Invoices To Sage with errors" & ex.Message, "Yes", "ProductInvoices", "ERROR", "", "")
            txtMessage.Text = "Finished loading Product Invoices To Sage with errors "

        Catch ex As Exception
            WriteLog("Finished loading Product Invoices To Sage with errors, .Net Error: " & ex.Message, "Yes", "ProductInvoices", "ERROR", "", "")
            txtMessage.Text = "Finished loading Product Invoices To Sage with errors "
        End Try


        ' Two collect-and-wait passes let objects that were kept alive only for finalization in
        ' the first pass be reclaimed in the second. This runs after both normal completion and a
        ' caught failure.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()

    End Sub

End Class
