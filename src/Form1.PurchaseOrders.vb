' Reads purchase order header rows from a spreadsheet through OleDb and turns each one into a Sage
' POPOrder for the supplier named in the row. It fills in the document number, dates, supplier
' reference and an optional delivery address, saves and locks the order, then reads the matching
' detail rows and adds and posts one stock item line per row. Every validation or posting problem
' clears the PostHeader flag and usually adds text to Error_Message. When an order's lines are
' done, it is confirmed and posted if the flag is still set, and cancelled if not. The lock is
' released and the garbage collector is forced at the end of the run.
Imports System.Collections.ObjectModel
Imports System.Configuration
Imports Sage.Accounting
Imports Sage.Accounting.BankingModule
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.Common
Imports Sage.Accounting.CurrencyModule
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Financials
Imports Sage.Accounting.POP
Imports Sage.Accounting.POP.Views
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.SalesLedger.Views
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Stock.Views
Imports Sage.Accounting.TaxModule
Imports Sage.Accounting.SystemManager
Imports Sage.Common.Data
Imports Sage.Common.DataAccess
Imports Sage.ObjectStore
Imports System.Data.OleDb
Imports Sage.Accounting.PersistentObjectExtenders
Imports Sage.FRS.Common.SupportPackage
Imports Sage.Accounting.NominalLedger

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles every header row in one pass. A bad order is logged and cancelled without stopping
    ''' the next one. An exception raised outside the inner Try blocks, such as a bad supplier
    ''' lookup or an unconvertible Date cell, goes to the outer Catch and ends the whole run.
    ''' </summary>
    Sub UploadPOsToSage()

        ' PostHeader is the success flag for one order. It becomes True only when the supplier is
        ' found, and any line failure sets it back to False. At the end it decides between
        ' Confirm/Post and Cancel.
        Dim PostHeader As Boolean = False
        Dim PostLine As Boolean = False
        Dim ItemCode As String
        Dim InvRef As String
        Dim SupplierCode As String
        Dim WHCode As String
        Dim NominalCode, CostCentre, Dept As String
        ' Qty, UnitBuyPrice and Dis are set again for each detail row before the line is built
        ' from them.
        Dim Qty, UnitBuyPrice, Dis As Decimal
        Dim TaxCode As Integer
        ' DelTaxCode is set to 999 when the DelTaxCode cell is empty. This marks it as not
        ' supplied, so the supplier's default tax code is used for the delivery address instead.
        Dim DelTaxCode As Integer
        Dim DelName, DelAdd1, DelAdd2, DelAdd3, DelAdd4, DelPostCode, DelCountryCode As String
        Dim AnalysisCode1, AnalysisCode2, AnalysisCode3, AnalysisCode4, AnalysisCode5, AnalysisCode6, AnalysisCode7, AnalysisCode8, AnalysisCode9, AnalysisCode10 As String
        Dim AnalysisCode11, AnalysisCode12, AnalysisCode13, AnalysisCode14, AnalysisCode15, AnalysisCode16, AnalysisCode17, AnalysisCode18, AnalysisCode19, AnalysisCode20 As String
        ' Nspec is built only when a NomCode cell is present. It is given to a line only if the
        ' nominal code was found for that same row, which is what NomCodeOK records.
        Dim Nspec As NominalSpecification
        ' Error_Message collects the reasons from all lines of one order and is included in the
        ' cancellation log. It is cleared at the start of each header row.
        Dim Error_Message As String = ""
        ' userlock holds the lock taken on the saved order while its lines are added. It is
        ' disposed after each order and again in the outer Finally.
        Dim userlock As ActiveLock = Nothing
        ' Passed as True to every order.Cancel call in this method.
        Dim UnallocateBanking As Boolean = True

        ' Marks the start of the run, both in the log and on the form's message box.
        WriteLog("POP Upload to Sage started", "No", "PurchaseOrders", "INFO", "", "")
        txtMessage.Text = "POP Upload to Sage started"

        ' Outer handler for the whole upload. Only exceptions not handled inside the loop reach
        ' its Catch blocks.
        Try


            'get order header records from excel and loop thru each entry 
            Dim ExcelHeaderConn As OleDbCommand = ExcelPOHeaderConnection()
            ' The header reader stays open for the whole loop. Each header row opens a second,
            ' separate command and reader for its detail rows.
            Dim ExcelHeadersrdr As OleDbDataReader
            ExcelHeadersrdr = ExcelHeaderConn.ExecuteReader()
            ' DetailDataOK records whether the detail query ran. It also decides later whether
            ' there is a detail reader to close.
            Dim DetailDataOK = False
            ' POPOrderNo is given a value only after an order has been confirmed and posted.
            Dim POPOrderNo As String
            ' NomCodeOK starts each row as "a NomCode cell was present". It is then narrowed to
            ' "that nominal code exists in Sage".
            Dim NomCodeOK As Boolean = False

            ' A sheet with no header rows skips the loop completely and goes straight to closing
            ' the reader and disposing the command.
            If Not ExcelHeadersrdr.HasRows Then

            Else
                ' One pass of this loop builds, fills and then either posts or cancels exactly one
                ' purchase order.
                While ExcelHeadersrdr.Read

                    ' Resets the per-order state so a failure in one order is not carried into the
                    ' next.
                    PostHeader = False
                    Error_Message = ""

                    'create sage PO object
                    Dim order As New POPOrder


                    '++++++++++++++++++++++++++++++++++++++
                    ' Get Supplier Code
                    '++++++++++++++++++++++++++++++++++++++
                    SupplierCode = Trim(ExcelHeadersrdr.Item("AccountRef"))
                    ' InvRef is read before the supplier check so that the "not a valid supplier"
                    ' log can still name the order.
                    InvRef = Trim(ExcelHeadersrdr.Item("InvRef"))

                    '++++++++++++++++++++++++++++++++++++++
                    ' Get Delivery Address
                    '++++++++++++++++++++++++++++++++++++++
                    If ExcelHeadersrdr.Item("DelName") Is DBNull.Value Then DelName = "" Else DelName = ExcelHeadersrdr.Item("DelName")
                    ' Each empty delivery field becomes "". This lets the later all-blank test use
                    ' plain string comparisons.
                    If ExcelHeadersrdr.Item("DelAdd1") Is DBNull.Value Then DelAdd1 = "" Else DelAdd1 = ExcelHeadersrdr.Item("DelAdd1")
                    If ExcelHeadersrdr.Item("DelAdd2") Is DBNull.Value Then DelAdd2 = "" Else DelAdd2 = ExcelHeadersrdr.Item("DelAdd2")
                    If ExcelHeadersrdr.Item("DelAdd3") Is DBNull.Value Then DelAdd3 = "" Else DelAdd3 = ExcelHeadersrdr.Item("DelAdd3")
                    If ExcelHeadersrdr.Item("DelAdd4") Is DBNull.Value Then DelAdd4 = "" Else DelAdd4 = ExcelHeadersrdr.Item("DelAdd4")
                    If ExcelHeadersrdr.Item("DelPostCode") Is DBNull.Value Then DelPostCode = "" Else DelPostCode = ExcelHeadersrdr.Item("DelPostCode")
                    If ExcelHeadersrdr.Item("DelCountryCode") Is DBNull.Value Then DelCountryCode = "" Else DelCountryCode = ExcelHeadersrdr.Item("DelCountryCode")
                    ' An Integer conversion of the cell. Text that is not numeric throws here,
                    ' outside any inner Try, and ends the run.
                    If ExcelHeadersrdr.Item("DelTaxCode") Is DBNull.Value Then DelTaxCode = 999 Else DelTaxCode = ExcelHeadersrdr.Item("DelTaxCode")

                    ' A new POPLedger is created for each header row. Its Setting supplies
                    ' AutoGenOrderReturnNos, used for numbering, and RecordCancelledOrdLines, used
                    ' when posting lines.
                    Dim ldgr As POPLedger = POPLedger.CreateNew()

                    'check supplier exits  if not fail
                    Dim sup As Supplier = SupplierFactory.Factory.Fetch(SupplierCode)
                    ' If the supplier code is unknown, the order is never saved or locked. Only a
                    ' failure is logged, and the loop moves to the next header row.
                    If Not sup Is Nothing Then
                        ' PostHeader is set to True here. Every later check can only clear it.
                        PostHeader = True
                        ' The supplier is set first so the defaults that come from the supplier
                        ' are in place before the delivery address is overridden.
                        order.Supplier = sup

                        '++++++++++++++++++++++++++++++++++++++++++++++++
                        ' Get default tax code from supplier
                        '+++++++++++++++++++++++++++++++++++++++++++++++++

                        Dim DefaultDelCode As Integer = sup.DefaultTaxCode.Code


                        '++++++++++++++++++++++++++++++++++++++++++++++
                        ' Get Invoice Ref
                        '+++++++++++++++++++++++++++++++++++++++++++
                        InvRef = Trim(ExcelHeadersrdr.Item("InvRef"))

                        ' InvRef becomes the document number only when the ledger's automatic
                        ' order numbering is off. When it is on, DocumentNo is not set by this
                        ' code.
                        If Not ldgr.Setting.AutoGenOrderReturnNos Then
                            WriteLog("Auto Gen Doc Nos is off - using InvRef: " & InvRef, "No", "PurchaseOrders", "INFO", InvRef, "")
                            order.DocumentNo = InvRef
                        Else
                            WriteLog("Auto Gen Doc Nos is on", "No", "PurchaseOrders", "INFO", "", "")
                        End If


                        '-----------------------------------------------------
                        'Document Date
                        '-----------------------------------------------------
                        order.DocumentDate = ExcelHeadersrdr.Item("Date")
                        ' The requested delivery date is always 14 days after the document date
                        ' read from the sheet. It is never taken from a column.
                        order.RequestedDeliveryDate = order.DocumentDate.AddDays(14)

                        '-----------------------------------------------------
                        ' Supplier Document fNo.
                        '-----------------------------------------------------
                        order.SupplierDocumentNo = Trim(ExcelHeadersrdr.Item("SuppOrderNo"))

                        '-----------------------------------------------------
                        ' OVERRIDE DEFAULT DELIVERY ADDRESS
                        '-----------------------------------------------------

                        If DelName = "" And DelAdd1 = "" And DelAdd2 = "" And DelAdd3 = "" And DelAdd4 = "" And DelPostCode = "" Then
                            'no address provided so leave default values unchanged
                        Else

                            ' All six address lines are written together. A row that gives only
                            ' DelName and DelPostCode therefore blanks the other four lines of the
                            ' default address instead of keeping them.
                            order.POPDocDelAddress.PostalName = DelName
                            order.POPDocDelAddress.AddressLine1 = DelAdd1
                            order.POPDocDelAddress.AddressLine2 = DelAdd2
                            order.POPDocDelAddress.AddressLine3 = DelAdd3
                            order.POPDocDelAddress.AddressLine4 = DelAdd4
                            ' DelCountryCode is not part of the all-blank test above. A row with
                            ' only a country code leaves the supplier's default delivery address,
                            ' country included, unchanged.
                            order.POPDocDelAddress.PostCode = DelPostCode

                            ' Set tax Code
                            If DelTaxCode = 999 Then

                                ' With no tax code in the sheet, the supplier's default tax code
                                ' is used. The Integer is narrowed to Short to match the lookup's
                                ' parameter.
                                Dim DefCode As Short = DefaultDelCode
                                order.POPDocDelAddress.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(DefCode)

                            Else
                                ' An explicit DelTaxCode cell overrides the supplier default. It
                                ' is narrowed to Short in the same way.
                                Dim DelTxCode As Short = DelTaxCode
                                order.POPDocDelAddress.TaxCode = TaxCodeFactory.Factory.FetchTaxCodeWithCode(DelTxCode)
                            End If


                            ' set Country Code and/or Print as on Address
                            If DelCountryCode <> "" Then
                                ' An unknown country code gives Nothing. In that case the country
                                ' fields are left as they were, with no error and no effect on
                                ' PostHeader.
                                Dim CCode As CountryCode = Sage.Accounting.SystemManager.CountryCodeFactory.Factory.Fetch(DelCountryCode)
                                If Not CCode Is Nothing Then
                                    order.POPDocDelAddress.CountryCode = CCode

                                    ' The country is stored twice: as the CountryCode reference
                                    ' and as the Country name text. The cast to the persistent
                                    ' address type is needed to reach the Country property.
                                    DirectCast(order.POPDocDelAddress, Sage.Accounting.PersistentPOPDocDelAddress).Country = CCode.Name
                                End If


                            End If
                        End If

                        '+++++++++++++++++++++++++++++++++++++++++++++++++
                        ' Get Items Details for order
                        '+++++++++++++++++++++++++++++++++++++++++++++++++

                        ' Detail rows are selected by the header's InvRef and AccountRef. Every line
                        ' for an order must carry the same InvRef and AccountRef as its header row.
                        Dim ExcelDetailConn As OleDbCommand = ExcelPODetailConnection(InvRef, ExcelHeadersrdr.Item("AccountRef"))
                        ' Declared without a value. It is only used when ExecuteReader succeeds,
                        ' and DetailDataOK guards that.
                        Dim ExcelDetailsrdr As OleDbDataReader

                        Try
                            ' If the detail query throws, the order has not been saved or locked
                            ' yet. It falls to the "No rows found" branch below and is cancelled.
                            ExcelDetailsrdr = ExcelDetailConn.ExecuteReader()
                            DetailDataOK = True
                        Catch ex As Exception
                            DetailDataOK = False
                            ' The log text names a numeric format problem as the cause of any
                            ' exception from the detail query.
                            WriteLog("Purchase Order " & InvRef & " Error getting data from Excel - numeric format ", "Yes", "PurchaseOrders", "Error", InvRef, "")
                            txtMessage.Text = "Purchase Order " & InvRef & " Error getting data from Excel - numeric format"
                        End Try


                        ' An order whose detail query failed or returned no rows is never saved
                        ' with Update. It goes straight to cancellation.
                        If DetailDataOK Then

                            '     'check if rows present to add to order
                            If ExcelDetailsrdr.HasRows Then


                                ' This Try covers the save, the lock and every detail row. Any
                                ' exception that escapes a row cancels the order and skips the
                                ' rest of its detail rows.
                                Try

                                    ' Save Order before adding details
                                    order.Update()
                                    ' The lock is taken after Update, on the saved order. It stays
                                    ' held through Confirm/Post or Cancel and is released near the
                                    ' end of the header iteration.
                                    userlock = Sage.Accounting.Application.Lock(order)

                                    ' Each detail row becomes at most one order line. Rows that
                                    ' fail validation still run the later steps, with only
                                    ' PostHeader and Error_Message recording the problem.
                                    While ExcelDetailsrdr.Read

                                        ' A new StockItems collection for each row. It is used
                                        ' only to look up the product code below.
                                        Dim psi As New StockItems

                                        '-----------------------------------------------------
                                        'Get Item details
                                        '-----------------------------------------------------
                                        If ExcelDetailsrdr.Item("Product") Is DBNull.Value OrElse Trim(ExcelDetailsrdr.Item("Product")) = "" Then
                                            ' A missing product does not skip the row. It only
                                            ' makes sure the whole order will be cancelled at the
                                            ' end.
                                            PostHeader = False
                                            Error_Message &= "Invalid or missing Product code "
                                        Else
                                            ItemCode = Trim(ExcelDetailsrdr.Item("Product"))
                                        End If

                                        If ExcelDetailsrdr.Item("WH") Is DBNull.Value OrElse Trim(ExcelDetailsrdr.Item("WH")) = "" Then
                                            ' A blank warehouse marks the order as failed, the
                                            ' same way a blank product does.
                                            PostHeader = False
                                            Error_Message &= "Invalid or missing WH code "
                                        Else
                                            WHCode = Trim(ExcelDetailsrdr.Item("WH"))
                                        End If

                                        If ExcelDetailsrdr.Item("Qty") Is DBNull.Value OrElse Trim(ExcelDetailsrdr.Item("Qty")) = "" Then
                                            ' A blank Qty marks the order as failed. The row is
                                            ' still processed, using the Qty left from earlier
                                            ' code.
                                            PostHeader = False
                                            Error_Message &= "Invalid or missing Qty "
                                        Else
                                            ' CDec throws on text that is not numeric. That
                                            ' exception is not caught here, so it reaches the
                                            ' Catch blocks at the end of the lines and cancels the
                                            ' order.
                                            Qty = Trim(CDec(ExcelDetailsrdr.Item("Qty")))
                                        End If


                                        '-----------------------------------------------------
                                        'Get Price if supplied if not use the best supplier price from the stock record
                                        '-----------------------------------------------------
                                        UnitBuyPrice = 0

                                        ' Price parsing is tried twice. The first attempt also
                                        ' compares the cell with "", and that comparison can throw
                                        ' for a numeric cell. The retry checks only for DBNull. An
                                        ' empty cell can still reach the inner catch and keeps the
                                        ' best supplier price. If both attempts throw for a cell
                                        ' with a value, the price is invalid and the order is
                                        ' cancelled.
                                        Try

                                            If ExcelDetailsrdr.Item("UnitPrice") Is DBNull.Value Or ExcelDetailsrdr.Item("UnitPrice") = "" Then
                                                'dont assign a price from here if price not supplier line value is nothing then stock item best supplier price is taken.
                                                WriteLine("No UnitPrice provided so best supplier price used : ")
                                            Else
                                                ' The Trim of a Decimal round-trips through a
                                                ' string. The result is converted back to Decimal
                                                ' when assigned.
                                                UnitBuyPrice = Trim(CDec(ExcelDetailsrdr.Item("UnitPrice")))
                                            End If

                                        Catch ex As Exception
                                            Try
                                                If ExcelDetailsrdr.Item("UnitPrice") Is DBNull.Value Then
                                                    'dont assign a price from here if price not supplier line value is nothing then stock item best supplier price is taken.
                                                    WriteLine("No UnitPrice provided so best supplier price used : ")
                                                Else
                                                    UnitBuyPrice = Trim(CDec(ExcelDetailsrdr.Item("UnitPrice")))
                                                End If
                                            Catch ex2 As Exception
                                                ' An empty cell that ended up in this Catch is not
                                                ' an error; the line keeps the best supplier price.
                                                ' A cell with a value that failed both conversions
                                                ' fails the order.
                                                If Not ExcelDetailsrdr.Item("UnitPrice") Is DBNull.Value Then
                                                    PostHeader = False
                                                    Error_Message &= "Invalid UnitPrice "
                                                End If
                                            End Try
                                        End Try

                                        '-----------------------------------------------------
                                        'Get Discount
                                        '-----------------------------------------------------
                                        If ExcelDetailsrdr.Item("DiscountAmount") Is DBNull.Value Then Dis = 0 Else Dis = ExcelDetailsrdr.Item("DiscountAmount")


                                        '-----------------------------------------------------
                                        'Get Tax Code
                                        '-----------------------------------------------------
                                        If ExcelDetailsrdr.Item("TaxCode") Is DBNull.Value OrElse Trim(ExcelDetailsrdr.Item("TaxCode")) = "" Then
                                            ' The tax code is required on every line. Without it
                                            ' the order is cancelled, even though the tax lookup
                                            ' later tolerates an unknown code.
                                            PostHeader = False
                                            Error_Message &= "Invalid or missing Tax Code "
                                        Else
                                            ' A cell whose text does not convert to Integer throws
                                            ' here. The order is then cancelled by the Catch
                                            ' blocks after the lines.
                                            TaxCode = ExcelDetailsrdr.Item("TaxCode")
                                        End If

                                        '-----------------------------------------------------
                                        ' Analysis Codes
                                        '-----------------------------------------------------

                                        If ExcelDetailsrdr.Item("Analysis1") Is DBNull.Value Then AnalysisCode1 = "" Else AnalysisCode1 = Strings.Left(ExcelDetailsrdr.Item("Analysis1"), 60)
                                        ' Every analysis value is cut to its first 60 characters,
                                        ' so a 75-character cell keeps characters 1 to 60. An
                                        ' empty cell gives "".
                                        If ExcelDetailsrdr.Item("Analysis2") Is DBNull.Value Then AnalysisCode2 = "" Else AnalysisCode2 = Strings.Left(ExcelDetailsrdr.Item("Analysis2"), 60)
                                        If ExcelDetailsrdr.Item("Analysis3") Is DBNull.Value Then AnalysisCode3 = "" Else AnalysisCode3 = Strings.Left(ExcelDetailsrdr.Item("Analysis3"), 60)
                                        If ExcelDetailsrdr.Item("Analysis4") Is DBNull.Value Then AnalysisCode4 = "" Else AnalysisCode4 = Strings.Left(ExcelDetailsrdr.Item("Analysis4"), 60)
                                        If ExcelDetailsrdr.Item("Analysis5") Is DBNull.Value Then AnalysisCode5 = "" Else AnalysisCode5 = Strings.Left(ExcelDetailsrdr.Item("Analysis5"), 60)
                                        If ExcelDetailsrdr.Item("Analysis6") Is DBNull.Value Then AnalysisCode6 = "" Else AnalysisCode6 = Strings.Left(ExcelDetailsrdr.Item("Analysis6"), 60)
                                        If ExcelDetailsrdr.Item("Analysis7") Is DBNull.Value Then AnalysisCode7 = "" Else AnalysisCode7 = Strings.Left(ExcelDetailsrdr.Item("Analysis7"), 60)
                                        If ExcelDetailsrdr.Item("Analysis8") Is DBNull.Value Then AnalysisCode8 = "" Else AnalysisCode8 = Strings.Left(ExcelDetailsrdr.Item("Analysis8"), 60)
                                        If ExcelDetailsrdr.Item("Analysis9") Is DBNull.Value Then AnalysisCode9 = "" Else AnalysisCode9 = Strings.Left(ExcelDetailsrdr.Item("Analysis9"), 60)
                                        If ExcelDetailsrdr.Item("Analysis10") Is DBNull.Value Then AnalysisCode10 = "" Else AnalysisCode10 = Strings.Left(ExcelDetailsrdr.Item("Analysis10"), 60)
                                        If ExcelDetailsrdr.Item("Analysis11") Is DBNull.Value Then AnalysisCode11 = "" Else AnalysisCode11 = Strings.Left(ExcelDetailsrdr.Item("Analysis11"), 60)
                                        If ExcelDetailsrdr.Item("Analysis12") Is DBNull.Value Then AnalysisCode12 = "" Else AnalysisCode12 = Strings.Left(ExcelDetailsrdr.Item("Analysis12"), 60)
                                        If ExcelDetailsrdr.Item("Analysis13") Is DBNull.Value Then AnalysisCode13 = "" Else AnalysisCode13 = Strings.Left(ExcelDetailsrdr.Item("Analysis13"), 60)
                                        If ExcelDetailsrdr.Item("Analysis14") Is DBNull.Value Then AnalysisCode14 = "" Else AnalysisCode14 = Strings.Left(ExcelDetailsrdr.Item("Analysis14"), 60)
                                        If ExcelDetailsrdr.Item("Analysis15") Is DBNull.Value Then AnalysisCode15 = "" Else AnalysisCode15 = Strings.Left(ExcelDetailsrdr.Item("Analysis15"), 60)
                                        If ExcelDetailsrdr.Item("Analysis16") Is DBNull.Value Then AnalysisCode16 = "" Else AnalysisCode16 = Strings.Left(ExcelDetailsrdr.Item("Analysis16"), 60)
                                        If ExcelDetailsrdr.Item("Analysis17") Is DBNull.Value Then AnalysisCode17 = "" Else AnalysisCode17 = Strings.Left(ExcelDetailsrdr.Item("Analysis17"), 60)
                                        If ExcelDetailsrdr.Item("Analysis18") Is DBNull.Value Then AnalysisCode18 = "" Else AnalysisCode18 = Strings.Left(ExcelDetailsrdr.Item("Analysis18"), 60)
                                        If ExcelDetailsrdr.Item("Analysis19") Is DBNull.Value Then AnalysisCode19 = "" Else AnalysisCode19 = Strings.Left(ExcelDetailsrdr.Item("Analysis19"), 60)
                                        If ExcelDetailsrdr.Item("Analysis20") Is DBNull.Value Then AnalysisCode20 = "" Else AnalysisCode20 = Strings.Left(ExcelDetailsrdr.Item("Analysis20"), 60)

                                        ' ========================================
                                        ' Nominal Codes
                                        ' ========================================


                                        If ExcelDetailsrdr.Item("NomCode") Is DBNull.Value Then
                                            ' With no NomCode, the line keeps whatever nominal
                                            ' specification it gets by default. This is not
                                            ' treated as an error.
                                            NominalCode = ""
                                            NomCodeOK = False
                                        Else
                                            ' NomCode, CostCentre and Dept are each cut to 8
                                            ' characters and then trimmed. A cell holding "4000
                                            ' X" becomes "4000" because the X is past the eighth
                                            ' character.
                                            NominalCode = Trim(Strings.Left(ExcelDetailsrdr.Item("NomCode"), 8))
                                            NomCodeOK = True
                                        End If
                                        ' CostCentre and Dept are only used together with a
                                        ' NomCode. Without a NomCode they are read but never
                                        ' applied.
                                        If ExcelDetailsrdr.Item("CostCentre") Is DBNull.Value Then CostCentre = "" Else CostCentre = Trim(Strings.Left(ExcelDetailsrdr.Item("CostCentre"), 8))
                                        If ExcelDetailsrdr.Item("Dept") Is DBNull.Value Then Dept = "" Else Dept = Trim(Strings.Left(ExcelDetailsrdr.Item("Dept"), 8))


                                        '-----------------------------------------------------
                                        ' Use Nominal Code if they are supplied
                                        '-----------------------------------------------------
                                        If NomCodeOK Then

                                            Try

                                                ' The three parts are combined into one
                                                ' specification and checked with a fetch. An unknown
                                                ' combination, or an exception from either call, is
                                                ' logged and ignored, and the order is not failed.
                                                Nspec = Sage.Accounting.Common.NominalSpecificationFactory.Factory.CreateNew(NominalCode, CostCentre, Dept)
                                                If Not NominalCodeFactory.Factory.Fetch(Nspec) Is Nothing Then
                                                    NomCodeOK = True
                                                Else
                                                    WriteLog("Nominal code supplied does not exist - ignored (" & NominalCode & "/" & CostCentre & "/" & Dept & ")", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                    NomCodeOK = False
                                                End If

                                            Catch ex As Exception
                                                WriteLog("Nominal code supplied does not exist - ignored (" & NominalCode & "/" & CostCentre & "/" & Dept & ")", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                NomCodeOK = False
                                            End Try

                                        End If


                                        '-----------------------------------------------------
                                        ' Find stock code for this item/warehouse
                                        '-----------------------------------------------------

                                        Dim CurrentStockItem As StockItem = Nothing

                                        Try
                                            ' If the item lookup throws, CurrentStockItem stays
                                            ' Nothing. The row then also takes the "Missing stock
                                            ' item" branch below, so Error_Message gets two
                                            ' entries for the same product.
                                            CurrentStockItem = psi.Item(ItemCode)

                                        Catch ex As Exception
                                            PostHeader = False
                                            Error_Message &= " Stock item " & ItemCode & " Not found. Order cannot be created"

                                        End Try


                                        If Not CurrentStockItem Is Nothing Then

                                            ' Looks up the stock item's record in the named
                                            ' warehouse. The query filters on both the item and
                                            ' the warehouse name.
                                            Dim wsii As New WarehouseStockItemViews
                                            wsii.Query.Filters.Add(New Filter("Item", CurrentStockItem.Item))
                                            wsii.Query.Filters.Add(New Filter("[Warehouse].[Name]", WHCode))
                                            wsii.Query.Find()

                                            'Get item information
                                            Dim thisItem As WarehouseStockItemView = Nothing
                                            ' The results are checked again against WHCode, and
                                            ' the first view whose WarehouseName equals it is
                                            ' used.
                                            For Each wi As WarehouseStockItemView In wsii
                                                If wi.WarehouseName = WHCode Then
                                                    thisItem = wi
                                                    Exit For
                                                End If
                                            Next

                                            ' An item that exists but is not held in the given
                                            ' warehouse fails the order with an "Invalid location"
                                            ' message.
                                            If Not thisItem Is Nothing Then

                                                '-----------------------------------------------------
                                                ' Create Line
                                                '-----------------------------------------------------
                                                Dim ol As New Sage.Accounting.POP.POPStandardItemLine
                                                ' The line is linked to the saved order and to the
                                                ' stock item before its other fields are set.
                                                ol.POPOrderReturn = order
                                                ol.Item = CurrentStockItem

                                                '-----------------------------------------------------
                                                ' Nominal Code
                                                '-----------------------------------------------------
                                                Try
                                                    ' A nominal code the POP settings do not allow to be
                                                    ' changed raises an exception here. It is logged and
                                                    ' ignored, and the line keeps its own nominal code.
                                                    If NomCodeOK = True Then
                                                        ol.NominalSpecification = Nspec

                                                    End If


                                                Catch ex As Exception
                                                    WriteLog("Unable To Set Nominal code, check POP settings - ignored", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                    'ignore Nominal Code 
                                                End Try


                                                '-----------------------------------------------------

                                                'Warehouse
                                                ol.WarehouseItem = thisItem.WarehouseItem

                                                ' Qty is applied as given. Zero or negative values
                                                ' are not checked in this method.
                                                ol.LineQuantity = Qty

                                                ' A price of 0 is never written, so the line keeps
                                                ' the price it already has. This covers a missing
                                                ' price and a price of 0 given in the sheet.
                                                If UnitBuyPrice <> 0 Then ol.UnitBuyingPrice = UnitBuyPrice

                                                ' The discount is written as a per-unit value. An
                                                ' empty DiscountAmount cell gives 0.
                                                ol.UnitDiscountValue = Dis

                                                ' Tax Code

                                                Dim tc As TaxCodes = TaxCodesFactory.Factory.CreateNew
                                                ' Looks up the line tax code by its numeric Code
                                                ' from the sheet.
                                                tc.Query.Filters.Add(New Filter("Code", TaxCode))
                                                tc.Find()

                                                ' When First yields Nothing, the line keeps the tax
                                                ' code it already has, and PostHeader is not
                                                ' cleared.
                                                Dim itemTc As Sage.Accounting.TaxModule.TaxCode = tc.First
                                                If Not itemTc Is Nothing Then
                                                    ol.TaxCode = itemTc
                                                End If


                                                '-----------------------------------------------------
                                                ' Analysis Codes
                                                '-----------------------------------------------------

                                                Try
                                                    ' Each analysis code is set in its own Try, so one
                                                    ' rejected value does not stop the others or the
                                                    ' line from being posted.
                                                    ol.AnalysisCode1 = AnalysisCode1
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis1. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode2 = AnalysisCode2
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis2. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode3 = AnalysisCode3
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis3. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode4 = AnalysisCode4
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis4. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode5 = AnalysisCode5
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis5. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode6 = AnalysisCode6
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis6. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode7 = AnalysisCode7
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis7. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode8 = AnalysisCode8
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis8. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode9 = AnalysisCode9
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis9. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode10 = AnalysisCode10
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis10. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode11 = AnalysisCode11
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis11. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode12 = AnalysisCode12
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis12. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode13 = AnalysisCode13
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis13. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode14 = AnalysisCode14
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis14. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode15 = AnalysisCode15
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis15. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode16 = AnalysisCode16
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis16. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode17 = AnalysisCode17
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis17. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode18 = AnalysisCode18
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis18. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode19 = AnalysisCode19
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis19. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                Try
                                                    ol.AnalysisCode20 = AnalysisCode20
                                                Catch ex As Exception
                                                    WriteLog("Error writing Analysis20. Ensure amending Is allowed", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                End Try

                                                ' The line is added to the order's Lines before it
                                                ' is posted on its own.
                                                order.Lines.Add(ol)


                                                ' Each line is posted and committed in its own
                                                ' transaction. If Post throws, Commit is skipped,
                                                ' the Using block disposes the transaction, and
                                                ' PostHeader is cleared.
                                                Using trans As New PersistentObjectTransaction
                                                    Try
                                                        ' The ledger's RecordCancelledOrdLines setting is
                                                        ' passed straight to the line's Post call.
                                                        ol.Post(ldgr.Setting.RecordCancelledOrdLines)
                                                        trans.Commit()

                                                    Catch ex As Exception
                                                        ' A line that fails to post adds nothing to
                                                        ' Error_Message. The reason appears only in this log
                                                        ' entry.
                                                        WriteLog("Error posting order line " & InvRef & " - " & ItemCode & " ", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                                        PostHeader = False

                                                    End Try
                                                End Using

                                            Else
                                                ' The stock item exists but no matching warehouse
                                                ' record was found, so the order is failed for this
                                                ' row.
                                                PostHeader = False
                                                Error_Message &= "Invalid location given " & ItemCode & " - " & WHCode & " "
                                                WriteLog("Purchase Order " & InvRef & " Invalid location given " & ItemCode & " - " & WHCode & " ", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                            End If

                                        Else
                                            ' If stock item not valid fail
                                            PostHeader = False
                                            ' The product code did not resolve to a stock item,
                                            ' either because the lookup threw or because it
                                            ' returned Nothing.
                                            Error_Message &= "Missing stock item " & ItemCode & " "
                                            WriteLog("Purchase Order " & InvRef & "Missing stock item " & ItemCode & " ", "Yes", "PurchaseOrders", "Error", InvRef, "")
                                        End If

                                    End While    ' Lines

                                Catch ex As SageAccountingException

                                    ' A Sage exception from saving, locking or any line ends the
                                    ' line loop. The order is cancelled here and PostHeader is
                                    ' cleared, so it is cancelled a second time below.
                                    WriteLog("Purchase Order " & InvRef & " posting failed - DocNo " & order.DocumentNo.ToString & " " & ex.Message, "Yes", "PurchaseOrders", "FAIL", InvRef, order.DocumentNo.ToString)
                                    order.Cancel(UnallocateBanking)
                                    PostHeader = False


                                Catch ex As Exception
                                    ' Any other exception in the same block is handled the same
                                    ' way: logged with the message, the order cancelled and
                                    ' PostHeader cleared.
                                    WriteLog("Purchase Order " & InvRef & " posting failed - DocNo " & order.DocumentNo.ToString & " " & ex.Message, "Yes", "PurchaseOrders", "FAIL", InvRef, order.DocumentNo.ToString)

                                    order.Cancel(UnallocateBanking)
                                    PostHeader = False

                                End Try
                            Else
                                ' The detail query ran but found no rows for this InvRef and
                                ' AccountRef. The order has not been saved, and it is cancelled
                                ' below.
                                PostHeader = False
                                WriteLog("Purchase Order " & POPOrderNo & " No rows found To load", "Yes", "PurchaseOrders", "FAIL", InvRef, order.DocumentNo.ToString)
                            End If

                        Else
                            ' The detail query threw, so there are no lines to add. The order
                            ' falls through to Cancel below.
                            PostHeader = False
                            WriteLog("Purchase Order " & POPOrderNo & " No rows found To load", "Yes", "PurchaseOrders", "FAIL", InvRef, order.DocumentNo.ToString)

                        End If

                        ' The detail reader is closed whether it had rows or not, and also after an
                        ' exception in the lines.
                        If DetailDataOK Then ExcelDetailsrdr.Close()
                        ' The detail command is disposed for every supplier-valid header row,
                        ' whether or not its query succeeded.
                        ExcelDetailConn.Dispose()


                        ' Only an order that passed every line check and posted every line reaches
                        ' Confirm and Post. Anything else is cancelled.
                        If PostHeader Then
                            Try
                                ' Confirm is called before Post. POPOrderNo takes the document
                                ' number only after both succeed.
                                order.Confirm()
                                order.Post()
                                POPOrderNo = order.DocumentNo.ToString()

                                WriteLog("Purchase Order " & POPOrderNo & "/ Inv Ref " & InvRef & " posted To Sage successfully", "No", "PurchaseOrders", "SUCCESS", InvRef, POPOrderNo)

                            Catch ex As Exception

                                ' If Confirm or Post throws, the order is cancelled and the
                                ' failure logged, and the loop goes on to the next header row.
                                WriteLog("Purchase Order " & InvRef & " posting failed", "Yes", "PurchaseOrders", "FAIL", InvRef, order.DocumentNo.ToString)
                                order.Cancel(UnallocateBanking)

                            End Try
                        Else
                            ' This is the cancellation for validation or line failures. The
                            ' accumulated Error_Message is added to the log text.
                            order.Cancel(UnallocateBanking)
                            WriteLog("Purchase Order " & InvRef & " posting failed " & Error_Message, "Yes", "PurchaseOrders", "FAIL", InvRef, order.DocumentNo.ToString)
                        End If


                        ' Releases the lock taken after Update. Orders that were never saved have
                        ' no lock taken in this iteration.
                        If Not userlock Is Nothing Then userlock.Dispose()

                    Else
                        ' If supplier not valid code fail
                        WriteLog("Purchase Order " & InvRef & " posting failed - " & SupplierCode & " Is Not a valid supplier", "Yes", "PurchaseOrders", "FAIL", InvRef, order.DocumentNo.ToString)
                    End If


                End While

            End If

            ' These are reached only when the loop finished without an exception.
            ExcelHeadersrdr.Close()
            ' The header reader is closed and released before its command is disposed.
            ExcelHeadersrdr = Nothing
            ExcelHeaderConn.Dispose()

        Catch ex As SageAccountingException

            ' Any exception not handled inside the loop ends the whole run. The InvRef logged is
            ' the one of the order being processed at that moment.
            WriteLog("InvRef " & InvRef & " Post Failed " & ex.Message, "Yes", "PurchaseOrders", "FAIL", InvRef, "")

        Catch ex As Exception
            WriteLog("InvRef " & InvRef & " Post Failed " & ex.Message, "Yes", "PurchaseOrders", "FAIL", InvRef, "")

        Finally
            ' Releases the lock held in userlock on every exit, normal or through an exception.
            If Not (userlock Is Nothing) Then userlock.Dispose()

        End Try


        ' Logged whether the run finished normally or ended in one of the Catch blocks above.
        WriteLog("POP Upload To Sage completed", "No", "PurchaseOrders", "INFO", "", "")
        txtMessage.Text = "POP Upload To Sage completed"


        '++++++++++++++++++++++++++++++++++++++++
        '   Run Garbage Collection to stop error
        '++++++++++++++++++++++++++++++++++++++++

        GC.Collect()
        ' WaitForPendingFinalizers lets the finalizers queued by the first Collect run. The second
        ' Collect can then reclaim the objects those finalizers released.
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

End Class
