' Reads product credit notes from a spreadsheet through OLE DB and creates, confirms and posts
' each one as a Sage sales credit note return. The header reader gives one row per note. Each
' valid row has its account looked up and is then saved and locked. A second reader, built from
' the row's InvRef and AccountRef, then supplies the lines, and each line is matched to a stock
' item, a warehouse, a nominal code, a price, a discount and a tax code. A note is posted only
' when none of its lines failed. Each failure is written through WriteLog and counted in
' ErrorCount, and the final count chooses the closing message shown in txtMessage.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.ComponentModel
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Threading
Imports Sage.Accounting.SOP
Imports Sage.Accounting.Stock
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.Financials
Imports Sage.ObjectStore
Imports Sage.Accounting.Application
Imports Sage.Accounting.Common
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.Projects
Imports Sage.Accounting.Services
Imports Sage.Accounting.Contacts
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.CashManagement
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.PriceBook
Imports Sage.Common.Structure
Imports Sage.Manufacturing.BusinessObjects

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes no arguments. What it loads depends on ExcelCRNHeaderConnection,
    ''' ExcelCRNDetailConnection and LoadLimit. Exceptions raised inside the main Try are caught
    ''' here and not rethrown, so a caller learns the outcome only from the log and txtMessage.
    ''' </summary>
    Public Sub UploadProductCreditsToSage()
        ' Load the Product Credit Note information into an Oledb datareader and
        ' cycle through the datareader until all the Product Credit Note transactions are uploaded.
        Dim i As Integer
        Dim objReader As OleDbDataReader
        Dim NominalCode As String
        ' Holds the specification built for the current line. It is assigned to a line only while
        ' NominalGood is True, so a value left over from an earlier line is never applied after a
        ' failed lookup.
        Dim NomSpec As Sage.Accounting.Common.NominalSpecification
        Dim WarehouseName As String
        Dim Description As String
        Dim PickingListComment As String
        Dim DespatchNoteComment As String
        Dim Analysis1 As String
        Dim Analysis2 As String
        Dim Analysis3 As String
        Dim Analysis4 As String
        Dim Analysis5 As String
        Dim Analysis6 As String
        Dim InvRef As String
        ' Counts each failed header row and each failed line across the whole run. A note with two
        ' bad lines adds 2, not 1.
        Dim ErrorCount As Integer
        ' Set for every line from the result of the nominal lookup. It decides whether NomSpec
        ' replaces the line's default nominal.
        Dim NominalGood As Boolean
        Dim allowableWarningType As Type
        ' Reused across header rows. A fresh SOPCreditNoteReturn is created for each valid row
        ' that is processed, so nothing carries over between notes.
        Dim CreditNoteReturn As SOPCreditNoteReturn = Nothing
        Dim SinglestockItem As StockItem
        ' Created once and used only as a lookup by product code for every line of every note.
        Dim StockItemList As New StockItems
        Dim CostCode As String
        Dim DeptCode As String
        Dim AccountRef As String
        Dim CustOrderNo As String
        Dim DeliveryName As String
        Dim DeliveryAddress1 As String
        Dim DeliveryAddress2 As String
        Dim DeliveryAddress3 As String
        Dim DeliveryAddress4 As String
        Dim DeliveryPostcode As String
        Dim DeliveryCountryCode As String
        ' An integer so that it can hold 999, which marks a missing DelTaxCode cell. Only other
        ' values are applied to the delivery address.
        Dim DeliveryTaxCode As Integer
        Dim DocumentDate As Date
        Dim DateRequested As Date
        Dim DatePromised As Date
        Dim OrderDiscount As Double
        ' LoadCreditNote records whether the customer fields were set without error.
        ' LoadCreditNoteLine records whether the detail reader opened. GoodToPost stays True only
        ' while no line of the current note has failed.
        Dim LoadCreditNote As Boolean
        Dim LoadCreditNoteLine As Boolean
        Dim GoodToPost As Boolean
        Dim GoodValidationDetail As Boolean

        Try
            WriteLog("Starting Loading Product Credit Notes To Sage", "No", "ProductCredits", "INFO", "", "")

            ' Counts the valid header rows taken up for processing and is compared with LoadLimit.
            ' Rows whose customer is missing still count toward the limit.
            i = 0
            ErrorCount = 0
            Dim Readerobj As OleDbDataReader

            ' The command is disposed once every header row has been read.
            Dim myHeaderCommand As OleDbCommand = ExcelCRNHeaderConnection()
            ' The header reader stays open for the whole run, and each detail reader is opened and
            ' closed inside it, one note at a time.
            Readerobj = myHeaderCommand.ExecuteReader()

            ' With no rows the loop is skipped, and the run ends with the plain completion message
            ' because ErrorCount is still 0.
            If Readerobj.HasRows Then
                While Readerobj.Read()

                    ' This flag is reset for every header row. A row that fails any mandatory
                    ' check is skipped without creating a note, logged and counted in ErrorCount.
                    GoodValidationDetail = True

                    ' Retrieve the Header information into variables to enable validation

                    'Sage Invoice reference - Mandatory
                    If Readerobj("InvRef") Is System.DBNull.Value Then
                        GoodValidationDetail = False
                    Else
                        ' This untruncated value is used only for validation. It is cut to 30
                        ' characters again before it is used.
                        InvRef = Readerobj("InvRef")
                    End If

                    'Customer Order No

                    If Readerobj("CustOrderNo") Is System.DBNull.Value Then
                        ' An empty value is still written to CustomerDocumentNo, so a blank cell
                        ' clears that field rather than leaving it unset.
                        CustOrderNo = ""
                    Else
                        CustOrderNo = Readerobj("CustOrderNo")
                    End If

                    'Delivery Name
                    If Readerobj("DelName") Is System.DBNull.Value Then
                        DeliveryName = ""
                    Else
                        DeliveryName = CType(Readerobj("DelName"), String)
                    End If

                    'Delivery Address lines
                    If Readerobj("DelAdd1") Is System.DBNull.Value Then
                        DeliveryAddress1 = ""
                    Else
                        DeliveryAddress1 = CType(Readerobj("DelAdd1"), String)
                    End If

                    If Readerobj("DelAdd2") Is System.DBNull.Value Then
                        DeliveryAddress2 = ""
                    Else
                        DeliveryAddress2 = CType(Readerobj("DelAdd2"), String)
                    End If

                    If Readerobj("DelAdd3") Is System.DBNull.Value Then
                        DeliveryAddress3 = ""
                    Else
                        DeliveryAddress3 = CType(Readerobj("DelAdd3"), String)
                    End If

                    If Readerobj("DelAdd4") Is System.DBNull.Value Then
                        DeliveryAddress4 = ""
                    Else
                        DeliveryAddress4 = CType(Readerobj("DelAdd4"), String)
                    End If

                    If Readerobj("DelPostCode") Is System.DBNull.Value Then
                        DeliveryPostcode = ""
                    Else
                        DeliveryPostcode = CType(Readerobj("DelPostCode"), String)
                    End If

                    If Readerobj("DelCountryCode") Is System.DBNull.Value Then
                        DeliveryCountryCode = ""
                    Else
                        DeliveryCountryCode = CType(Readerobj("DelCountryCode"), String)
                    End If

                    If Readerobj("DelTaxCode") Is System.DBNull.Value Then
                        ' The 999 value makes the delivery address keep its own tax code unless
                        ' the sheet supplies one.
                        DeliveryTaxCode = 999
                    Else
                        DeliveryTaxCode = CType(Readerobj("DelTaxCode"), Integer)
                    End If

                    'Customer Reference - Mandatory
                    If Readerobj("AccountRef") Is System.DBNull.Value Or Readerobj("AccountRef").ToString = "" Then
                        GoodValidationDetail = False
                    End If

                    'Invoice Date - Mandatory
                    If Readerobj("Date") Is System.DBNull.Value Then
                        ' A null Date fails the row here. The block below still gives DocumentDate
                        ' a value so that the date fallbacks always have something to copy.
                        GoodValidationDetail = False
                    End If

                    ' Document Date - Mandatory. Excel date format should be m/d/yyyy
                    If Readerobj("Date") Is System.DBNull.Value Then
                        DocumentDate = Date.Today
                    Else
                        Try
                            ' An implicit conversion. A cell that cannot be turned into a date,
                            ' such as the text "n/a", falls back to today's date without failing
                            ' the row or writing a log entry.
                            DocumentDate = Readerobj("Date")
                        Catch ex As Exception
                            DocumentDate = Date.Today
                        End Try
                    End If

                    'Date Requested. Excel date format should be m/d/yyyy
                    If Readerobj("DateRequested") Is System.DBNull.Value Then
                        ' The fallbacks chain from one date to the next. With Date 3/1/2024 and
                        ' both DateRequested and DatePromised blank, all three dates become
                        ' 3/1/2024. With only DatePromised blank, it copies DateRequested.
                        DateRequested = DocumentDate
                    Else
                        Try
                            DateRequested = Readerobj("DateRequested")
                        Catch ex As Exception
                            DateRequested = DocumentDate
                        End Try
                    End If

                    'Date Promised. Excel date format should be m/d/yyyy
                    If Readerobj("DatePromised") Is System.DBNull.Value Then
                        DatePromised = DateRequested
                    Else
                        Try
                            DatePromised = Readerobj("DatePromised")
                        Catch ex As Exception
                            DatePromised = DateRequested
                        End Try
                    End If

                    'Order Discount
                    If Readerobj("OrderDiscount") Is System.DBNull.Value Then
                        ' A blank or unconvertible discount becomes 0, which applies no document
                        ' discount. No log entry records this.
                        OrderDiscount = 0.0
                    Else
                        Try
                            OrderDiscount = Readerobj("OrderDiscount")
                        Catch ex As Exception
                            OrderDiscount = 0.0
                        End Try
                    End If

                    ' End of field validations

                    If GoodValidationDetail = True Then
                        ' Once i reaches LoadLimit, later valid rows are passed over silently and
                        ' not counted as errors. With LoadLimit 5 and 8 valid rows, only the first
                        ' 5 are processed.
                        If i < LoadLimit Then

                            ' Cuts the reference to its first 30 characters. A 35-character
                            ' reference keeps characters 1 to 30, and that shorter value is used
                            ' in every log entry and in the detail query.
                            InvRef = Strings.Left(Convert.ToString(Readerobj("InvRef")), 30)
                            AccountRef = Readerobj("AccountRef")
                            ' Create a new Credit Note.
                            CreditNoteReturn = New SOPCreditNoteReturn

                            ' Fetch returns Nothing for an unknown account. That case is logged as
                            ' a missing customer and counted in ErrorCount.
                            Dim SalesCustomer As Customer = CustomerFactory.Factory.Fetch(AccountRef)

                            ' allow credit note to be created regardless of invalid fields
                            Sage.Accounting.Application.AllowableWarnings.Add(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.CustomerHasExceededCreditLimitException))
                            ' These warnings are registered before any property is set, so they
                            ' are already in force when the customer and the delivery dates are
                            ' assigned.
                            Sage.Accounting.Application.AllowableWarnings.Add(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.Ex20301Exception))
                            Sage.Accounting.Application.AllowableWarnings.Add(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.Ex20302Exception))
                            Sage.Accounting.Application.AllowableWarnings.Add(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.CustomerOnHoldException))
                            Sage.Accounting.Application.AllowableWarnings.Add(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.DeliveryDateIsEarlierThanOrderDateException))
                            Sage.Accounting.Application.AllowableWarnings.Add(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.DeliveryDateIsInThePastException))

                            ' Fetch returning Nothing is the only way a customer is treated as
                            ' missing. An exception from Fetch itself is not caught here and goes
                            ' to the outer handlers.
                            If Not SalesCustomer Is Nothing Then
                                Try
                                    ' Populate the customer, document date, requested and promised delivery dates, overall discount and customer document number
                                    CreditNoteReturn.Customer = SalesCustomer

                                    CreditNoteReturn.DocumentDate = DocumentDate
                                    CreditNoteReturn.RequestedDeliveryDate = DateRequested
                                    CreditNoteReturn.PromisedDeliveryDate = DatePromised
                                    CreditNoteReturn.DiscountOrSurchargeType = 0
                                    ' The discount read as Double is converted to Decimal. For
                                    ' example, 2.5 in the sheet becomes a document discount
                                    ' percent value of 2.5.
                                    CreditNoteReturn.DocumentDiscountPercentValue = CDec(OrderDiscount)
                                    CreditNoteReturn.CustomerDocumentNo = CustOrderNo

                                    LoadCreditNote = True
                                Catch ex As Exception
                                    ' SalesCustomer cannot be Nothing in this handler, because the
                                    ' Try runs only for a fetched customer. OnHold decides which
                                    ' of the two messages is logged.
                                    If SalesCustomer.OnHold Then
                                        WriteLog("On InvRef " & InvRef & " Customer " & Readerobj("AccountRef") & "  is on hold, credit note cannot be processed.", "Yes", "ProductCredits", "ERROR", InvRef, "")
                                    Else
                                        WriteLog("On InvRef " & InvRef & " there is a problem with Customer " & Readerobj("AccountRef") & ", credit note cannot be processed.", "Yes", "ProductCredits", "ERROR", InvRef, "")
                                    End If

                                    LoadCreditNote = False
                                    ErrorCount = ErrorCount + 1
                                End Try
                            Else
                                ' A missing account adds one error and skips the note's detail
                                ' lines entirely, because the detail command is only built when
                                ' LoadCreditNote is True.
                                ErrorCount = ErrorCount + 1
                                LoadCreditNote = False
                                WriteLog("On InvRef " & InvRef & " Customer " & Readerobj("AccountRef") & "  does Not exist, credit note cannot be processed.", "Yes", "ProductCredits", "ERROR", InvRef, "")
                            End If

                            If LoadCreditNote Then

                                ' Update and lock the Credit Note so that changes to lines can be saved later.
                                CreditNoteReturn.Update()
                                ' From here on the note is saved, and every failure path below
                                ' calls Cancel on it.
                                Sage.Accounting.Application.Lock(CreditNoteReturn)


                                ' The detail command is built from the truncated InvRef and from
                                ' AccountRef, so the lines are read with the same values that
                                ' appear in the log.
                                Dim myDetailCommand As OleDbCommand = ExcelCRNDetailConnection(InvRef, AccountRef)

                                Try
                                    ' Any failure to open the detail reader is logged as a
                                    ' numeric-format problem. No lines are added in that case,
                                    ' and the saved note is cancelled and counted in ErrorCount.
                                    objReader = myDetailCommand.ExecuteReader()
                                    ' Opening the reader is the only step inside this Try. A
                                    ' failure while reading a row later is handled by the per-line
                                    ' checks instead.
                                    LoadCreditNoteLine = True
                                Catch
                                    LoadCreditNoteLine = False
                                    ErrorCount = ErrorCount + 1
                                    CreditNoteReturn.Cancel()
                                    WriteLog("Product Credit Note " & InvRef & " Error getting data from Excel - numeric format ", "Yes", "ProductCredits", "ERROR", InvRef, "")
                                    txtMessage.Text = "Product Credit Note " & InvRef & " Error getting data from Excel - numeric format"
                                End Try

                                If LoadCreditNoteLine Then
                                    ' Starts True for each note. A note whose detail query returns
                                    ' no rows keeps it True and goes on to Confirm and Post with
                                    ' no lines.
                                    GoodToPost = True

                                    ' Reading continues after a failed line. Each further bad line
                                    ' adds another error and calls Cancel again on the same note.
                                    While objReader.Read()
                                        ' Set the tax code to be used for each line

                                        If objReader("TaxCode") Is System.DBNull.Value Then
                                            WriteLog("Error loading ProductCredit Note To Sage - missing TaxCode", "Yes", "ProductCredits", "ERROR", "", "")
                                            txtMessage.Text = "Error loading Product Credit Note To Sage - missing TaxCode"
                                            GoodToPost = False
                                            ErrorCount = ErrorCount + 1
                                            CreditNoteReturn.Cancel()
                                            ' Skips only this line. The remaining lines are still
                                            ' read, logged and counted, but the note cannot post
                                            ' because GoodToPost is now False.
                                            Continue While
                                        End If


                                        ' Get the Credit note line details (description up to 60 , picking list comment, despatch note coment, Analysis fields 1-6 
                                        If objReader("Description") Is System.DBNull.Value Then
                                            Description = ""
                                        Else
                                            ' Left keeps up to 60 characters. Shorter text is kept
                                            ' whole, and a 75-character description loses its last
                                            ' 15 characters.
                                            Description = Strings.Left(objReader("Description"), 60)
                                        End If

                                        If objReader("PickingListComment") Is System.DBNull.Value Then
                                            PickingListComment = ""
                                        Else
                                            ' The picking list comment and the despatch note
                                            ' comment are each cut to 160 characters. The analysis
                                            ' codes below are cut to 60.
                                            PickingListComment = Strings.Left(objReader("PickingListComment"), 160)
                                        End If

                                        If objReader("DespatchNoteComment") Is System.DBNull.Value Then
                                            DespatchNoteComment = ""
                                        Else
                                            DespatchNoteComment = Strings.Left(objReader("DespatchNoteComment"), 160)
                                        End If

                                        If objReader("Analysis1") Is System.DBNull.Value Then
                                            Analysis1 = ""
                                        Else
                                            Analysis1 = Strings.Left(objReader("Analysis1"), 60)
                                        End If

                                        If objReader("Analysis2") Is System.DBNull.Value Then
                                            Analysis2 = ""
                                        Else
                                            Analysis2 = Strings.Left(objReader("Analysis2"), 60)
                                        End If

                                        If objReader("Analysis3") Is System.DBNull.Value Then
                                            Analysis3 = ""
                                        Else
                                            Analysis3 = Strings.Left(objReader("Analysis3"), 60)
                                        End If

                                        If objReader("Analysis4") Is System.DBNull.Value Then
                                            Analysis4 = ""
                                        Else
                                            Analysis4 = Strings.Left(objReader("Analysis4"), 60)
                                        End If

                                        If objReader("Analysis5") Is System.DBNull.Value Then
                                            Analysis5 = ""
                                        Else
                                            Analysis5 = Strings.Left(objReader("Analysis5"), 60)
                                        End If

                                        If objReader("Analysis6") Is System.DBNull.Value Then
                                            Analysis6 = ""
                                        Else
                                            Analysis6 = Strings.Left(objReader("Analysis6"), 60)
                                        End If

                                        ' Get the nominal details for the Credit Note line and test to see if they exist in Sage200. 
                                        ' If they do not exist, ignore and pick up the default nominal code defined in Sage200.

                                        If objReader("NomCode") Is System.DBNull.Value Then
                                            ' An empty code is still passed to CreateNew. If no
                                            ' nominal matches, the line keeps the default nominal.
                                            NominalCode = ""
                                        Else
                                            ' Truncation happens before trimming. A cell " 4000
                                            ' " is cut to " 4000   " and then trimmed to "4000".
                                            NominalCode = Trim(Strings.Left(objReader("NomCode"), 8))
                                        End If
                                        If objReader("CostCentre") Is System.DBNull.Value Then
                                            CostCode = ""
                                        Else
                                            CostCode = Trim(Strings.Left(objReader("CostCentre"), 8))
                                        End If
                                        If objReader("Dept") Is System.DBNull.Value Then
                                            DeptCode = ""
                                        Else
                                            DeptCode = Trim(Strings.Left(objReader("Dept"), 8))
                                        End If

                                        Try
                                            ' CreateNew combines the account, cost centre and
                                            ' department. Fetch then returns the matching nominal
                                            ' code, or Nothing if none exists.
                                            NomSpec = NominalSpecificationFactory.Factory.CreateNew(NominalCode, CostCode, DeptCode)
                                            Dim NominalCodeobj As Sage.Accounting.NominalLedger.NominalCode = Sage.Accounting.NominalLedger.NominalCodeFactory.Factory.Fetch(NomSpec)

                                            If Not NominalCodeobj Is Nothing Then
                                                NominalGood = True
                                            Else
                                                WriteLog("Nominal code supplied does Not exist - ignored (" & NominalCode & "/" & CostCode & "/" & DeptCode & ")", "No", "ProductCredits", "INFO", "", "")
                                                NominalGood = False
                                            End If
                                        Catch
                                            ' Any exception from CreateNew or Fetch is handled
                                            ' like a missing code. It is logged as INFO, not
                                            ' counted in ErrorCount, and the line falls back to
                                            ' the default nominal.
                                            WriteLog("Nominal code supplied does Not exist - ignored (" & NominalCode & "/" & CostCode & "/" & DeptCode & ")", "No", "ProductCredits", "INFO", "", "")
                                            NominalGood = False
                                        End Try
                                        ' Test to see if this StockItem exists in the collection of stock items for this product.
                                        Try
                                            ' CStr throws on a null Product cell. The Catch then
                                            ' turns that into Nothing, so a blank product is
                                            ' reported as "Product not found".
                                            SinglestockItem = StockItemList.Item(Trim(CStr(objReader("Product"))))
                                        Catch
                                            SinglestockItem = Nothing
                                        End Try
                                        ' WarehouseName holds the WH column, not the product. It is
                                        ' matched against the warehouse name below and printed as
                                        ' the warehouse in error messages.
                                        WarehouseName = Trim(Convert.ToString(objReader("WH")))

                                        If Not SinglestockItem Is Nothing Then
                                            ' Do something with the stockitem and populate the SOP items

                                            Dim warehouseitem As New Sage.Accounting.Stock.Views.WarehouseStockItemViews

                                            ' Set up the search criteria for the most recent matching item

                                            warehouseitem.Query.Filters.Add(New Filter("Item", SinglestockItem.Item))
                                            ' Both filters apply together, so only rows for this
                                            ' item held in the warehouse named in the WH cell are
                                            ' returned.
                                            warehouseitem.Query.Filters.Add(New Filter("[Warehouse].[Name]", WarehouseName))
                                            warehouseitem.Query.Find()
                                            Dim singlewarehouseitem As Sage.Accounting.Stock.Views.WarehouseStockItemView = Nothing

                                            ' The empty loop only walks the results. Afterwards
                                            ' the variable holds the last row returned, or Nothing
                                            ' when the query matched no rows.
                                            For Each singlewarehouseitem In warehouseitem
                                            Next singlewarehouseitem

                                            ' If the query matched no rows, the line falls into
                                            ' the bad WH/Product branch below, and the note is
                                            ' cancelled and counted.
                                            If Not singlewarehouseitem Is Nothing Then
                                                Dim StandardItemLine As New SOPStandardItemLine
                                                ' The line is linked to the note before Item is set.
                                                ' Warehouse, quantity, price and tax are assigned
                                                ' after that.
                                                StandardItemLine.SOPOrderReturn = CreditNoteReturn
                                                Try
                                                    StandardItemLine.Item = SinglestockItem


                                                    Try
                                                        If NominalGood Then
                                                            ' Assigned only after a successful lookup. If the
                                                            ' assignment throws, the Catch logs it and the
                                                            ' default nominal stays, without failing the line.
                                                            StandardItemLine.NominalSpecification = NomSpec
                                                            WriteLog("Nominal found : " & NomSpec.Reference & " / " & NomSpec.Department & " / " & NomSpec.CostCentre, "No", "ProductCredits", "INFO", "", "")
                                                        End If
                                                    Catch
                                                        WriteLog("Error setting Nominal Specification. Default used.", "Yes", "ProductCredits", "INFO", "", "")
                                                    End Try

                                                    StandardItemLine.WarehouseItem = singlewarehouseitem.WarehouseItem
                                                    allowableWarningType = GetType(Sage.Accounting.Exceptions.Ex21123Exception)
                                                    ' These two warnings are registered on the line
                                                    ' itself, not on the note. The Finally below removes
                                                    ' them whether the line was added or not.
                                                    Sage.Accounting.Application.AllowableWarnings.Add(StandardItemLine, allowableWarningType)
                                                    ' allow stock item holding to be insufficient
                                                    allowableWarningType = GetType(Sage.Accounting.Exceptions.StockItemHoldingInsufficientException)
                                                    Sage.Accounting.Application.AllowableWarnings.Add(StandardItemLine, allowableWarningType)
                                                    ' The quantity passes through Double to Decimal, so
                                                    ' a cell holding "3" gives 3. A null or non-numeric
                                                    ' Qty throws, and the outer Catch fails the line.
                                                    StandardItemLine.LineQuantity = CDec(CDbl(objReader("Qty")))
                                                    ' A blank Description keeps the stock item's own
                                                    ' description on the line.
                                                    If Description <> "" Then
                                                        StandardItemLine.ItemDescription = Description
                                                    End If

                                                    ' Price, discount and tax code from the sheet are
                                                    ' applied only with this permission. Without it the
                                                    ' line is still added with its defaults.
                                                    If CreditNoteReturn.SOPUserPermission.OverridePricesDiscounts Then

                                                        allowableWarningType = GetType(Sage.Accounting.Exceptions.Ex20319Exception)
                                                        Sage.Accounting.Application.AllowableWarnings.Add(StandardItemLine, allowableWarningType)

                                                        ' The picker works out the best price for this
                                                        ' customer, item, quantity, unit and currency. Its
                                                        ' result is used only when the UnitPrice cell is
                                                        ' blank.
                                                        Dim picker As New BestPricePicker()
                                                        picker.Customer = SalesCustomer
                                                        picker.StockItem = SinglestockItem
                                                        picker.Quantity = StandardItemLine.LineQuantity

                                                        Dim stockUnit As StockItemUnit = SinglestockItem.StockUnitOfMeasure.StockItemUnit
                                                        ' The stock multiple and the trading multiple are
                                                        ' both taken from the item's stock unit, so the
                                                        ' price is evaluated in that single unit.
                                                        picker.StockUnitMultiple = stockUnit.MultipleOfBaseUnit
                                                        picker.PricingUnit = stockUnit
                                                        picker.TradingUnitMultiple = stockUnit.MultipleOfBaseUnit

                                                        picker.TradingCurrency = SalesCustomer.CustomerAccount.Currency
                                                        ' Evaluate runs for every line that has the
                                                        ' permission, even when the sheet supplies a price.
                                                        Dim priceProfile As PriceProfile = picker.Evaluate()

                                                        Try
                                                            ' Or evaluates both sides, so the comparison with an
                                                            ' empty string also runs on a null or numeric cell.
                                                            ' If that comparison throws, the Catch repeats the
                                                            ' check using only the null test.
                                                            If objReader("UnitPrice") Is System.DBNull.Value Or objReader("UnitPrice") = "" Then
                                                                StandardItemLine.UnitSellingPrice = priceProfile.Price
                                                                WriteLog("No UnitPrice provided so best customer price used : " & priceProfile.Price.ToString, "No", "ProductCredits", "INFO", "", "")
                                                            Else
                                                                ' A supplied price such as "12.5" is converted
                                                                ' through Double to Decimal 12.5. Text that cannot
                                                                ' be converted throws.
                                                                StandardItemLine.UnitSellingPrice = CDec(CDbl(objReader("UnitPrice")))
                                                            End If
                                                        Catch
                                                            ' A failure here is passed on, so an unreadable
                                                            ' price fails the line.
                                                            Try
                                                                ' This is the retry without the empty-string
                                                                ' comparison. A null cell still gets the picker's
                                                                ' price, and anything else must convert to a number.
                                                                If objReader("UnitPrice") Is System.DBNull.Value Then
                                                                    StandardItemLine.UnitSellingPrice = priceProfile.Price
                                                                    WriteLog("No UnitPrice provided so best customer price used : " & priceProfile.Price.ToString, "No", "ProductCredits", "INFO", "", "")
                                                                Else
                                                                    StandardItemLine.UnitSellingPrice = CDec(CDbl(objReader("UnitPrice")))
                                                                End If
                                                            Catch
                                                                ' Rethrowing sends the failure to the line-level
                                                                ' Catch. The line is not added, the note is
                                                                ' cancelled, and the error is counted.
                                                                Throw
                                                            End Try

                                                        End Try

                                                        allowableWarningType = GetType(Sage.Accounting.Exceptions.Ex20320Exception)
                                                        Sage.Accounting.Application.AllowableWarnings.Add(StandardItemLine, allowableWarningType)
                                                        Try
                                                            ' Follows the same pattern as UnitPrice. If the
                                                            ' combined null-or-empty test throws, the Catch
                                                            ' retries with only the null check.
                                                            If Not (objReader("DiscountAmount") Is System.DBNull.Value Or objReader("DiscountAmount") = "") Then
                                                                ' A discount of 0 is not written, so the line keeps
                                                                ' whatever unit discount it already has.
                                                                If objReader("DiscountAmount") <> 0 Then
                                                                    ' CType to Decimal throws on text such as "abc". The
                                                                    ' fallback then rethrows, and that fails the line.
                                                                    StandardItemLine.UnitDiscountValue = CType(objReader("DiscountAmount"), Decimal)
                                                                End If
                                                            End If
                                                        Catch
                                                            ' An unconvertible discount is passed on and fails
                                                            ' the line.
                                                            Try
                                                                If objReader("DiscountAmount") Is System.DBNull.Value = False Then
                                                                    If objReader("DiscountAmount") <> 0 Then
                                                                        StandardItemLine.UnitDiscountValue = CType(objReader("DiscountAmount"), Decimal)
                                                                    End If
                                                                End If
                                                            Catch
                                                                Throw
                                                            End Try
                                                        End Try

                                                        ' The TaxCode cell is trimmed, converted to an
                                                        ' integer and then to a Short. A cell " 1 " fetches
                                                        ' tax code 1, and a non-numeric cell throws and
                                                        ' fails the line.
                                                        Dim NewTaxCode As Sage.Accounting.TaxModule.TaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CShort(CInt(Trim(CStr(objReader("TaxCode"))))))
                                                        ' An unknown code returns Nothing, and the line
                                                        ' keeps its default tax code without any log entry.
                                                        If Not NewTaxCode Is Nothing Then
                                                            StandardItemLine.TaxCode = NewTaxCode

                                                        End If

                                                    Else
                                                        ' This is logged as an ERROR but not counted in
                                                        ' ErrorCount, and GoodToPost is left as it is, so
                                                        ' the note can still post with default prices.
                                                        WriteLog("User does not have permission to override prices/discounts", "Yes", "ProductCredits", "ERROR", "", "")
                                                    End If

                                                    ' Comments and analysis codes are set for every
                                                    ' line, and empty strings are written when their
                                                    ' cells were blank.
                                                    StandardItemLine.PickingListComment = PickingListComment
                                                    StandardItemLine.DespatchNoteComment = DespatchNoteComment
                                                    StandardItemLine.AnalysisCode1 = Analysis1
                                                    StandardItemLine.AnalysisCode2 = Analysis2
                                                    StandardItemLine.AnalysisCode3 = Analysis3
                                                    StandardItemLine.AnalysisCode4 = Analysis4
                                                    StandardItemLine.AnalysisCode5 = Analysis5
                                                    StandardItemLine.AnalysisCode6 = Analysis6

                                                    ' The line joins the note only after every field
                                                    ' above succeeded. A failure anywhere earlier leaves
                                                    ' it out of the note.
                                                    CreditNoteReturn.Lines.Add(StandardItemLine)
                                                Catch ex As Exception
                                                    ' A cell that cannot be read (Qty, UnitPrice,
                                                    ' DiscountAmount or TaxCode) fails the line: the note
                                                    ' is cancelled and counted, and the next line is read.
                                                    GoodToPost = False
                                                    ' The line failure is counted once here, even though
                                                    ' Cancel has already been called on the note by an
                                                    ' earlier failed line.
                                                    ErrorCount = ErrorCount + 1
                                                    ' Convert.ToString is used because the product cell
                                                    ' may be null, and in that case the message shows an
                                                    ' empty product.
                                                    WriteLog("Product Credit Note " & AccountRef & " / " & InvRef & "  - line for " & Trim(Convert.ToString(objReader("Product"))) & " cannot be loaded: " & ex.Message, "Yes", "ProductCredits", "ERROR", InvRef, "")
                                                    CreditNoteReturn.Cancel()
                                                Finally
                                                    ' Runs after success and after failure. IsAllowed is
                                                    ' checked before each Delete, so only warnings that
                                                    ' were actually registered on this line are removed.
                                                    allowableWarningType = GetType(Sage.Accounting.Exceptions.Ex21123Exception)
                                                    If Sage.Accounting.Application.AllowableWarnings.IsAllowed(StandardItemLine, allowableWarningType) Then
                                                        Sage.Accounting.Application.AllowableWarnings.Delete(StandardItemLine, allowableWarningType)
                                                    End If
                                                    allowableWarningType = GetType(Sage.Accounting.Exceptions.StockItemHoldingInsufficientException)
                                                    If Sage.Accounting.Application.AllowableWarnings.IsAllowed(StandardItemLine, allowableWarningType) Then

                                                        Sage.Accounting.Application.AllowableWarnings.Delete(StandardItemLine, allowableWarningType)
                                                    End If
                                                    allowableWarningType = GetType(Sage.Accounting.Exceptions.Ex20319Exception)
                                                    If Sage.Accounting.Application.AllowableWarnings.IsAllowed(StandardItemLine, allowableWarningType) Then

                                                        Sage.Accounting.Application.AllowableWarnings.Delete(StandardItemLine, allowableWarningType)
                                                    End If
                                                    allowableWarningType = GetType(Sage.Accounting.Exceptions.Ex20320Exception)
                                                    If Sage.Accounting.Application.AllowableWarnings.IsAllowed(StandardItemLine, allowableWarningType) Then

                                                        Sage.Accounting.Application.AllowableWarnings.Delete(StandardItemLine, allowableWarningType)
                                                    End If
                                                End Try


                                            Else
                                                ' The product exists but has no row in the named
                                                ' warehouse, so the note is cancelled and counted.
                                                GoodToPost = False
                                                ErrorCount = ErrorCount + 1
                                                WriteLog("Product Credit Note " & AccountRef & " / " & InvRef & "  - Bad WH/Product combination " & WarehouseName & "/" & Trim(CStr(objReader("Product"))) & " ", "Yes", "ProductCredits", "ERROR", InvRef, "")
                                                CreditNoteReturn.Cancel()
                                                WriteLog("Product Credit Note cancelled", "No", "ProductCredits", "INFO", "", "")
                                            End If
                                        Else
                                            ' No stock item matched the product code, or the code
                                            ' cell could not be read.
                                            GoodToPost = False
                                            ErrorCount = ErrorCount + 1
                                            WriteLog("Product Credit Note " & AccountRef & " / " & InvRef & "  - Product not found " & Trim(Convert.ToString(objReader("Product"))) & " ", "Yes", "ProductCredits", "ERROR", InvRef, "")

                                            CreditNoteReturn.Cancel()
                                            WriteLog("Product Credit Note cancelled", "No", "ProductCredits", "INFO", InvRef, "")

                                        End If
                                    End While

                                    ' The detail reader and its command are released before the
                                    ' delivery address and posting steps, while the header reader
                                    ' stays open.
                                    objReader.Close()
                                    myDetailCommand.Dispose()

                                    ' The invoice address is replaced only when at least one of
                                    ' the name, the address lines or the postcode has text. A row
                                    ' with only DelCountryCode or DelTaxCode keeps the invoice
                                    ' address.
                                    If Not ((DeliveryName = "") And (DeliveryAddress1 = "") And (DeliveryAddress2 = "") And (DeliveryAddress3 = "") And (DeliveryAddress4 = "") And (DeliveryPostcode = "")) Then
                                        CreditNoteReturn.UseInvoiceAddress = False

                                        CreditNoteReturn.SOPDocDelAddress.PostalName = DeliveryName
                                        CreditNoteReturn.SOPDocDelAddress.AddressLine1 = DeliveryAddress1
                                        CreditNoteReturn.SOPDocDelAddress.AddressLine2 = DeliveryAddress2
                                        CreditNoteReturn.SOPDocDelAddress.AddressLine3 = DeliveryAddress3
                                        CreditNoteReturn.SOPDocDelAddress.AddressLine4 = DeliveryAddress4
                                        CreditNoteReturn.SOPDocDelAddress.PostCode = DeliveryPostcode

                                        ' The 999 value set for a null cell leaves the delivery
                                        ' address tax code unchanged.
                                        If DeliveryTaxCode <> 999 Then
                                            CreditNoteReturn.SOPDocDelAddress.TaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CType(DeliveryTaxCode, Short))
                                        End If

                                        If DeliveryCountryCode <> "" Then
                                            ' An unknown country code returns Nothing, and the
                                            ' address keeps its current country without any log
                                            ' entry.
                                            Dim mycountrycode As CountryCode = CountryCodeFactory.Factory.Fetch(DeliveryCountryCode)

                                            If Not mycountrycode Is Nothing Then
                                                CreditNoteReturn.SOPDocDelAddress.CountryCode = mycountrycode
                                                CreditNoteReturn.SOPDocDelAddress.Country = mycountrycode.Name
                                            End If

                                        End If

                                    End If

                                    ' Confirm and Post are skipped when any line failed. In that
                                    ' case the note has already been cancelled.
                                    If GoodToPost Then
                                        WriteLog("Post Product Credit Note transaction started", "No", "ProductCredits", "INFO", InvRef, "")

                                        Try


                                            ' Confirm runs before Post. A failure in either goes
                                            ' to the Catch, which cancels the note.
                                            CreditNoteReturn.Confirm(True)
                                            CreditNoteReturn.Post(True)

                                            WriteLog("Product Credit Note " & AccountRef & " / " & InvRef & " posted to Sage ", "No", "ProductCredits", "SUCCESS", InvRef, "")
                                            txtMessage.Text = "Product Credit Note " & AccountRef & " " & InvRef & " posted to Sage"

                                            ' The note-level warnings are removed here, and this
                                            ' happens only after a successful post.
                                            Sage.Accounting.Application.AllowableWarnings.Delete(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.Ex21190Exception))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.CustomerHasExceededCreditLimitException))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.Ex20301Exception))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.Ex20302Exception))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.CustomerOnHoldException))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.DeliveryDateIsEarlierThanOrderDateException))
                                            Sage.Accounting.Application.AllowableWarnings.Delete(CreditNoteReturn, GetType(Sage.Accounting.Exceptions.DeliveryDateIsInThePastException))


                                        Catch ex As Exception
                                            ' Logged as FAIL and counted. The note is cancelled
                                            ' next, and the loop moves on to the next header row.
                                            WriteLog("Product Credit Note " & AccountRef & " / " & InvRef & " commit failed " & ex.Message, "Yes", "ProductCredits", "FAIL", InvRef, "")
                                            txtMessage.Text = "Credit Note " & AccountRef & " " & InvRef & " commit failed"
                                            ErrorCount = ErrorCount + 1

                                            CreditNoteReturn.Cancel()
                                            WriteLog("Product Credit Note cancelled", "No", "ProductCredits", "INFO", InvRef, "")
                                        End Try
                                    End If

                                End If
                            End If
                            ' Incremented for each valid row processed within the limit, whether
                            ' its note posted, failed or had no customer.
                            i = i + 1
                        End If
                    Else
                        ' Rows missing InvRef, AccountRef or Date are counted here and never reach
                        ' the LoadLimit check.
                        ErrorCount = ErrorCount + 1
                        ' Convert.ToString prints a null cell as an empty string, so the message
                        ' can still name whichever of the two fields is present.
                        WriteLog("Product Credit Note " & Convert.ToString(Readerobj("AccountRef")) & " / " & Convert.ToString(Readerobj("InvRef")) & "  - missing InvRef, AccountRef or Date, credit note cannot be processed.", "Yes", "ProductCredits", "ERROR", "", "")
                    End If

                End While

            End If
            ' Runs only when no exception escaped the loop. Otherwise control jumps straight to
            ' the handlers below.
            Readerobj.Close()
            myHeaderCommand.Dispose()

            ' ErrorCount counts failures across all header rows. A run with no header rows finishes with
            ' the plain completion message.
            If ErrorCount > 0 Then
                ' Any error in any note, including a missing customer or a failed line, leads to
                ' this message asking the user to check the log.
                WriteLog("Finished loading Product Credit Notes To Sage with " & ErrorCount.ToString & " errors.", "Yes", "ProductCredits", "INFO", "", "")
                txtMessage.Text = "Finished loading Product Credit Notes To Sage with " & ErrorCount.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Product Credit Notes To Sage", "No", "ProductCredits", "INFO", "", "")
                txtMessage.Text = "Finished loading Product Credit Notes To Sage"
            End If

        Catch exSage As Sage.Accounting.Exceptions.SageAccountingException
            ' The Sage-specific handler must come before the general one, because a Catch for
            ' Exception placed first would also take Sage exceptions.
            WriteLog("Finished loading Product Credit Notes To Sage with errors" & exSage.Message, "Yes", "ProductCredits", "INFO", "", "")
            txtMessage.Text = "Finished loading Product Credit Notes To Sage with errors "
        Catch ex As Exception
            WriteLog("Finished loading Product Credit Notes To Sage with errors, .Net Error: " & ex.Message, "Yes", "ProductCredits", "INFO", "", "")
            txtMessage.Text = "Finished loading Product Credit Notes To Sage with errors "
        End Try
        ' Two collect and wait pairs run, so objects whose finalizers ran in the first pass can be
        ' reclaimed in the second.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

End Class
