' Reads rows from two spreadsheet-backed OleDb readers and writes them into Sage accounting stock.
' One routine creates stock items with optional description, manufacturer, part number, product
' group, warehouse and bin; the other posts paired goods-out and goods-in movements to move a
' quantity between bins. Both walk their reader row by row and wrap each row in its own handlers,
' so most row errors are logged through WriteLog and counted instead of stopping the run. Both
' then write a summary to the log and to txtMessage. The product upload stops creating items once
' its count of keyed rows reaches LoadLimit, and each routine ends with a forced garbage
' collection to free the Sage objects it used.
Imports InteractiveStudios.QlmLicenseLib
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Upload Products To Sage"
    ' declare Qlm license class

    Public Sub UploadProductsToSage()
        ' Each row with a non-empty ProductCode becomes a new StockItem, saved in its own
        ' transaction, so one failed product does not undo the products committed before it.
        Dim ProdCode As String
        Dim Counter As Integer
        ' ProductsCounter counts every keyed row, whether created, failed or past the limit, and
        ' is the value compared to LoadLimit. FailedProductsCounter counts only rows whose build
        ' or save threw. Counter only drives the progress refresh.
        Dim ProductsCounter As Integer
        Dim FailedProductsCounter As Integer
        Dim SkipRecord As Boolean = False
        ' Records whether AddWarehouse succeeded for the current row; the bin is only added when
        ' this is True, because AddLocation needs the warehouse object found for the same row.
        Dim HasWarehouse As Boolean

        Dim ProductCmd As OleDb.OleDbCommand
        Dim ProductDR As OleDb.OleDbDataReader

        Try
            WriteLog("Starting loading Products To Sage", "No", "Products", "INFO", "", "")

            ProductsCounter = 0
            Counter = 0
            FailedProductsCounter = 0

            ProductCmd = ExcelProductConnection()
            ProductDR = ProductCmd.ExecuteReader()

            If ProductDR.HasRows Then

                While ProductDR.Read()

                    ' Rows with a null or empty ProductCode are skipped entirely and do not
                    ' advance ProductsCounter, so they do not use up the load limit. The code is
                    ' trimmed only after this test, so a code of spaces passes it and reaches the
                    ' product as an empty string.
                    If Not (ProductDR("ProductCode") Is DBNull.Value Or ProductDR("ProductCode").ToString = "") Then 'Check if a key value has been supplied and if so proceed
                        ProdCode = Trim(CStr(ProductDR("ProductCode")))

                        ' Rows are created only while ProductsCounter is below LoadLimit. With
                        ' LoadLimit = 100, the keyed rows counted 0 to 99 are created, the row
                        ' counted 100 writes the limit message once, and later rows are read but
                        ' skipped silently.
                        If ProductsCounter < LoadLimit Then
                            Dim Products As New Sage.Accounting.Stock.StockItems
#Region "Create Account"
                            SkipRecord = False
                            Try
                                If Not SkipRecord Then
                                    Dim Product As New Sage.Accounting.Stock.StockItem
                                    Dim warehouse As Warehouse

                                    Product.Code = ProdCode
                                    ' The name is cut to its first 60 characters before trimming.
                                    ' Anything thrown while setting it, or the product group
                                    ' below, is not caught locally and ends in the outer handler,
                                    ' which logs FAIL and counts the product as failed.
                                    Product.Name = Trim(Strings.Left(ProductDR("Name"), 60))

                                    ' set other supplied properties if they exist
                                    Try

                                        ' Or evaluates both operands, so a DBNull value still
                                        ' reaches the = comparison with "", which throws. The
                                        ' catch then repeats the test with only the DBNull check,
                                        ' so the description is set for any non-null value and
                                        ' left unset for null; an empty string passes the first
                                        ' test without error and is left unset. Manufacturer,
                                        ' PartNo, WH and Bin below use the same two-step pattern.
                                        If Not (ProductDR("Description") Is DBNull.Value Or ProductDR("Description") = "") Then
                                            Product.Description = Trim(ProductDR("Description"))
                                        End If

                                    Catch ex As Exception

                                        ' Errors in this second attempt are swallowed, so a bad
                                        ' optional field leaves the property unset and the product
                                        ' is still saved.
                                        Try
                                            If Not (ProductDR("Description") Is DBNull.Value) Then
                                                Product.Description = Trim(ProductDR("Description"))
                                            End If

                                        Catch ex2 As Exception

                                        End Try

                                    End Try

                                    Try
                                        If Not (ProductDR("Manufacturer") Is DBNull.Value Or ProductDR("Manufacturer") = "") Then
                                            Product.Manufacturer = Trim(CStr(ProductDR("Manufacturer")))
                                        End If

                                    Catch ex As Exception

                                        Try
                                            If Not (ProductDR("Manufacturer") Is DBNull.Value) Then
                                                Product.Manufacturer = Trim(CStr(ProductDR("Manufacturer")))
                                            End If

                                        Catch ex2 As Exception

                                        End Try

                                    End Try

                                    Try
                                        If Not (ProductDR("PartNo") Is DBNull.Value Or ProductDR("PartNo") = "") Then
                                            Product.PartNumber = Trim(CStr(ProductDR("PartNo")))
                                        End If
                                    Catch ex As Exception

                                        Try
                                            If Not (ProductDR("PartNo") Is DBNull.Value) Then
                                                Product.PartNumber = Trim(CStr(ProductDR("PartNo")))
                                            End If

                                        Catch ex2 As Exception

                                        End Try

                                    End Try

                                    Dim prodGroups As New ProductGroups
                                    ' The group is looked up by the trimmed ProductGroup value
                                    ' only when the ProductGroups collection has entries;
                                    ' otherwise the property is not assigned.
                                    If Not prodGroups.IsEmpty Then
                                        Product.ProductGroup = prodGroups.Item(Trim(ProductDR("ProductGroup")))
                                    End If

                                    'Set Product Warehouse and Bin
                                    HasWarehouse = False
                                    Dim warehouses As New Warehouses
                                    Try
                                        ' The warehouse is found by the trimmed WH value and
                                        ' attached to the product. HasWarehouse becomes True only
                                        ' after AddWarehouse returns, so a failed lookup leaves it
                                        ' False and no bin is added.
                                        If Not (ProductDR("WH") Is DBNull.Value Or ProductDR("WH") = "") Then
                                            warehouse = warehouses.Item(Trim(ProductDR("WH")))
                                            Product.AddWarehouse(warehouse)
                                            HasWarehouse = True
                                        End If
                                    Catch ex As Exception
                                        Try
                                            If Not (ProductDR("WH") Is DBNull.Value) Then
                                                warehouse = warehouses.Item(Trim(ProductDR("WH")))
                                                Product.AddWarehouse(warehouse)
                                                HasWarehouse = True
                                            End If
                                        Catch ex2 As Exception

                                        End Try
                                    End Try

                                    If HasWarehouse Then
                                        Try
                                            If Not (ProductDR("Bin") Is DBNull.Value Or ProductDR("Bin") = "") Then

                                                ' A bin named "unspecified", compared after trimming
                                                ' and lowercasing so "UNSPECIFIED " matches too, is
                                                ' not added as a location. Any other non-empty bin
                                                ' is added under the warehouse attached above.
                                                If Trim(CStr(ProductDR("Bin"))).ToLower <> "unspecified" Then
                                                    Product.AddLocation(Trim(CStr(ProductDR("Bin"))), warehouse)
                                                End If

                                            End If
                                        Catch ex As Exception

                                            Try
                                                If Not (ProductDR("Bin") Is DBNull.Value) Then

                                                    If Trim(CStr(ProductDR("Bin"))).ToLower <> "unspecified" Then
                                                        Product.AddLocation(Trim(CStr(ProductDR("Bin"))), warehouse)
                                                    End If

                                                End If
                                            Catch ex2 As Exception

                                            End Try
                                        End Try

                                    End If

                                    Try
                                        ' If Update throws, Commit is never reached and the Using
                                        ' block disposes the transaction uncommitted. The success
                                        ' log and txtMessage are written only after Commit
                                        ' returns.
                                        Using Transaction As Sage.ObjectStore.PersistentObjectTransaction = New PersistentObjectTransaction
                                            ' With a warehouse, an Update error skips Commit and
                                            ' goes to the FAIL handler below, which adds it to
                                            ' FailedProductsCounter. Without one, the error is
                                            ' logged here as ERROR first, then goes on to the same
                                            ' FAIL handler.
                                            If HasWarehouse Then
                                                Product.Update(CType(4, Sage.ObjectStore.UpdateFlags))
                                            Else
                                                Try
                                                    Product.Update(CType(4, Sage.ObjectStore.UpdateFlags))
                                                Catch ex As Exception
                                                    WriteLog("Product " & ProdCode & " Error " & ex.Message, "Yes", "Products", "ERROR", ProdCode, "")
                                                    Throw
                                                End Try
                                            End If

                                            Transaction.Commit()
                                            WriteLog("Product " & ProdCode & " Posted successfully", "No", "Products", "SUCCESS", ProdCode, "")
                                            txtMessage.Text = "Product " & ProdCode & " Posted successfully"
                                        End Using
                                    Catch ex As SageAccountingException
                                        WriteLog("Product " & ProdCode & " Post Failed " & ex.Message, "Yes", "Products", "FAIL", ProdCode, "")
                                        FailedProductsCounter += 1
                                    Catch ex As Exception
                                        WriteLog("Product " & ProdCode & " Post Failed " & ex.Message, "Yes", "Products", "FAIL", ProdCode, "")
                                        FailedProductsCounter += 1
                                    End Try

                                    ' Dropping these references lets the garbage collection at the
                                    ' end of the method release the Sage objects; the next row
                                    ' builds fresh ones.
                                    Product = Nothing
                                    warehouses = Nothing
                                    warehouse = Nothing

                                End If
                            Catch ex As SageAccountingException
                                WriteLog("Product " & ProdCode & " Post Failed " & ex.Message, "Yes", "Products", "FAIL", ProdCode, "")
                                FailedProductsCounter += 1
                            Catch ex As Exception
                                WriteLog("Product " & ProdCode & " Post Failed " & ex.Message, "Yes", "Products", "FAIL", ProdCode, "")
                                FailedProductsCounter += 1
                            Finally

                            End Try

#End Region
                            ' The form is refreshed every tenth processed row so txtMessage
                            ' updates during a long run, and Application.DoEvents lets the window
                            ' handle pending messages while the loop is busy. The count shown is
                            ' ProductsCounter before it is incremented for the current row.
                            Counter += 1
                            If Counter = 10 Then
                                txtMessage.Text = "Uploaded " & ProductsCounter.ToString & " products To Sage"
                                Application.DoEvents()
                                Refresh()
                                Counter = 0
                            End If
                        Else
                            If ProductsCounter = LoadLimit Then
                                WriteLog("You have reached the record load limit for this license code", "Yes", "Products", "INFO", "", "")
                            End If
                        End If
                        ' Incremented for every keyed row, inside or past the limit, which is what
                        ' lets the equality test above fire exactly once.
                        ProductsCounter += 1
                    End If
                    'End of Account Details
                End While
                ProductDR.Close()
                ProductCmd.Dispose()
            End If

            ' Rows skipped because of the load limit are not failures and do not appear in this
            ' count.
            If FailedProductsCounter > 0 Then
                WriteLog("Finished loading Products To Sage with " & FailedProductsCounter.ToString & " errors.", "Yes", "Products", "ERROR", "", "")
                txtMessage.Text = "Finished loading Products To Sage with " & FailedProductsCounter.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Products To Sage", "No", "", "", "", "")
                txtMessage.Text = "Finished loading Products To Sage"
            End If

        Catch ex As Exception

            ' Reached only for errors outside the per-row handlers, such as opening the reader or
            ' reading ProductCode; products committed before the error stay committed and the
            ' summary above is not written.
            WriteLog("Finished loading Products To Sage with errors, .Net Error: " & ex.Message, "Yes", "Products", "ERROR", "", "")
            txtMessage.Text = "Finished loading Products To Sage with errors "

        End Try

        ' Performs garbage collection to release all Sage 200 components
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' The second collection reclaims objects whose finalizers ran during the first
        ' WaitForPendingFinalizers.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Each spreadsheet row moves a quantity of one product from a source warehouse and bin to a
    ''' destination warehouse and bin by posting a goods-out movement and a goods-in movement
    ''' together. Rows are independent: a failure is logged against the row's Ref and counted, and
    ''' the loop moves on to the next row.
    ''' </summary>
    Private Sub UploadStockTransToSage()
        Dim CreditAmount As Double
        Dim DebitAmount As Double
        Dim ProdCode As String
        Dim DestProdCode As String


        Try
            WriteLog("Starting Stock Transfer process", "No", "StockTrans", "INFO", "", "")

            Dim movementBalances As Sage.Accounting.Stock.MovementBalances

            Dim StockTransQty As String

            Dim secondRef As String

            Dim stdRef As String
            Dim atQty As String

            Dim atSrcLo As String
            Dim atLo As String

            Dim atWh As String
            Dim atDestWh As String

            ' Counts rows with no matching location, rows that failed to post, and rows that threw
            ' while being read; rows with an empty Product are skipped without being counted.
            Dim FailedTransferCount As Integer = 0


            ' Instantiate movement globals
            movementBalances = New Sage.Accounting.Stock.MovementBalances

            Dim StockTransCmd As OleDb.OleDbCommand = ExcelStkTransConnection()
            Dim StockTransDR As OleDb.OleDbDataReader

            StockTransDR = StockTransCmd.ExecuteReader()

            While StockTransDR.Read()
                Dim warehouse2 As New Warehouses

                ' Each per-row Sage object starts as Nothing so the Finally block can tell which
                ' ones were created before the row finished or failed, and dispose only those.
                Dim creditMovements As Sage.Accounting.Stock.StockGoodsOutMovementActivity = Nothing
                Dim debitMovements As Sage.Accounting.Stock.StockGoodsInMovementActivity = Nothing
                Dim creditItems As Sage.Accounting.Stock.StockItems = Nothing
                Dim creditItem As Sage.Accounting.Stock.StockItem = Nothing
                Dim debitItems As Sage.Accounting.Stock.StockItems = Nothing
                Dim debitItem As Sage.Accounting.Stock.StockItem = Nothing

                Dim creditQuery As Sage.ObjectStore.Query = Nothing
                Dim debitQuery As Sage.ObjectStore.Query = Nothing

                Dim creditViews As Sage.Accounting.Stock.Views.BinItemWarehouseViews = Nothing
                Dim creditView As Sage.Accounting.Stock.Views.BinItemWarehouseView = Nothing
                Dim debitViews As Sage.Accounting.Stock.Views.BinItemWarehouseViews = Nothing
                Dim debitView As Sage.Accounting.Stock.Views.BinItemWarehouseView = Nothing

                Try

                    ProdCode = Trim(Convert.ToString(StockTransDR("Product")))
                    ' Both codes come from the Product column, so the goods-out and goods-in
                    ' movements are for the same stock item and only its location changes.
                    DestProdCode = Trim(Convert.ToString(StockTransDR("Product")))

                    If ProdCode <> "" And DestProdCode <> "" Then

                        ' Both quantity strings come from the same Qty column, so the out and in
                        ' movements carry equal quantities. Each is converted with CDbl later, so
                        ' a non-numeric Qty throws there and the row is counted by the outer row
                        ' handler.
                        atQty = Convert.ToString(StockTransDR("Qty"))
                        StockTransQty = Convert.ToString(StockTransDR("Qty"))
                        stdRef = Convert.ToString(StockTransDR("Ref"))
                        ' Every movement gets this fixed second reference alongside the row's own
                        ' Ref.
                        secondRef = "E2S"

                        atSrcLo = Trim(Convert.ToString(StockTransDR("BinFrom")))
                        atLo = Trim(Convert.ToString(StockTransDR("BinTo")))
                        atWh = Trim(Convert.ToString(StockTransDR("WHFrom")))
                        atDestWh = Trim(Convert.ToString(StockTransDR("WHTo")))

                        creditMovements = New Sage.Accounting.Stock.StockGoodsOutMovementActivity()
                        debitMovements = New Sage.Accounting.Stock.StockGoodsInMovementActivity()

                        ' Get credit product
                        creditItems = New Sage.Accounting.Stock.StockItems()
                        ' An item that cannot be found makes this lookup or the PrimaryKey read
                        ' below fail, which the outer row handler logs as an error and counts.
                        creditItem = creditItems.Item(ProdCode)

                        ' Get debit product
                        debitItems = New Sage.Accounting.Stock.StockItems()
                        debitItem = debitItems.Item(DestProdCode)

                        ' Instantiate query 
                        creditQuery = New Sage.ObjectStore.Query()
                        debitQuery = New Sage.ObjectStore.Query()

                        ' Add filters for item, warehouse and bin
                        creditQuery.Filters.Add(New Sage.ObjectStore.Filter("ItemDbKey", creditItem.PrimaryKey.GetDbKey()))
                        creditQuery.Filters.Add(New Sage.ObjectStore.Filter("Name", atWh))
                        creditQuery.Filters.Add(New Sage.ObjectStore.Filter("BinName", atSrcLo))

                        ' Load view collection
                        creditViews = New Sage.Accounting.Stock.Views.BinItemWarehouseViews()
                        creditViews.Find(creditQuery)
                        creditView = creditViews.First

                        ' The destination location is found the same way from WHTo and BinTo; no
                        ' movement is posted unless both views are found.
                        debitQuery.Filters.Add(New Sage.ObjectStore.Filter("ItemDbKey", debitItem.PrimaryKey.GetDbKey()))
                        debitQuery.Filters.Add(New Sage.ObjectStore.Filter("Name", atDestWh))
                        debitQuery.Filters.Add(New Sage.ObjectStore.Filter("BinName", atLo))

                        ' Load view collection
                        debitViews = New Sage.Accounting.Stock.Views.BinItemWarehouseViews()
                        debitViews.Find(debitQuery)
                        debitView = debitViews.First
                        ' These three cases log an error and are added to FailedTransferCount.
                        If creditView Is Nothing And debitView Is Nothing Then
                            WriteLog("Stock Trans error - Failed to setup both in & out transactions/locations", "Yes", "StockTrans", "ERROR", stdRef, "")
                            FailedTransferCount += 1
                        ElseIf creditView Is Nothing Then
                            WriteLog("Stock Trans error - Failed to setup out transaction/location", "Yes", "StockTrans", "ERROR", stdRef, "")
                            FailedTransferCount += 1
                        ElseIf debitView Is Nothing Then
                            WriteLog("Stock Trans error - Failed to setup in transaction/location", "Yes", "StockTrans", "ERROR", stdRef, "")
                            FailedTransferCount += 1
                        Else
                            ' set allowable warnings
                            Dim QuantityExceedsFreeStockAvailableException_type As Type = GetType(Sage.Accounting.Exceptions.QuantityExceedsFreeStockAvailableException)
                            Dim StockItemHasNoFreeStockException_type As Type = GetType(Sage.Accounting.Exceptions.StockItemHasNoFreeStockException)
                            Dim StockItemHoldingBelowMinimumLevelException_type As Type = GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowMinimumLevelException)
                            Dim StockItemHoldingBelowReorderLevelException_type As Type = GetType(Sage.Accounting.Exceptions.StockItemHoldingBelowReorderLevelException)
                            Dim StockItemHoldingInsufficientException_type As Type = GetType(Sage.Accounting.Exceptions.StockItemHoldingInsufficientException)
                            Dim StockItemHoldingInsufficientReduceQuantityException_type As Type = GetType(Sage.Accounting.Exceptions.StockItemHoldingInsufficientReduceQuantityException)
                            Dim StockLevelBelowZeroException_type As Type = GetType(Sage.Accounting.Exceptions.StockLevelBelowZeroException)

                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, QuantityExceedsFreeStockAvailableException_type)
                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, StockItemHasNoFreeStockException_type)
                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, StockItemHoldingBelowMinimumLevelException_type)
                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, StockItemHoldingBelowReorderLevelException_type)
                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, StockItemHoldingInsufficientException_type)
                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, StockItemHoldingInsufficientReduceQuantityException_type)
                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, StockLevelBelowZeroException_type)

                            Dim InsufficientFreeStockException_type As Type = GetType(Sage.Accounting.Exceptions.InsufficientFreeStockException)
                            Dim IdenticalCreditDebitCodesException_type As Type = GetType(Sage.Accounting.Exceptions.IdenticalCreditDebitCodesException)

                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, InsufficientFreeStockException_type)
                            Sage.Accounting.Application.AllowableWarnings.Add(creditMovements, IdenticalCreditDebitCodesException_type)

                            ' set allowable warnings
                            Dim StockItemHoldingExceedsMaximumException_type As Type = GetType(Sage.Accounting.Exceptions.StockItemHoldingExceedsMaximumException)
                            Dim DebitIdenticalCreditDebitCodesException_type As Type = GetType(Sage.Accounting.Exceptions.IdenticalCreditDebitCodesException)

                            Sage.Accounting.Application.AllowableWarnings.Add(debitMovements, StockItemHoldingExceedsMaximumException_type)
                            Sage.Accounting.Application.AllowableWarnings.Add(debitMovements, DebitIdenticalCreditDebitCodesException_type)

                            ' Set key values on stock activity objects
                            ' Credit movement
                            creditMovements.StockItem = creditItem
                            ' Location is the bin item from the matched view, which ties item,
                            ' warehouse and bin together. The activity date is today's date with
                            ' no time part, and both references are trimmed.
                            creditMovements.Location = creditView.BinItem
                            creditMovements.Quantity = CDbl(atQty)
                            creditMovements.CostPrice = CreditAmount
                            creditMovements.IssuePrice = CreditAmount
                            creditMovements.ActivityDate = DateTime.Now.Date
                            creditMovements.Reference = Trim(stdRef)
                            creditMovements.SecondReference = Trim(secondRef)

                            ' Debit movement
                            debitMovements.StockItem = debitItem
                            debitMovements.Location = debitView.BinItem
                            debitMovements.Quantity = CDbl(StockTransQty)
                            debitMovements.CostPrice = DebitAmount
                            debitMovements.ActivityDate = DateTime.Now.Date
                            debitMovements.Reference = Trim(stdRef)
                            debitMovements.SecondReference = Trim(secondRef)

                            ' Update stock activities
                            Try
                                ' Both movements are updated in one transaction, and Commit runs
                                ' only after both Updates return, so if the goods-in Update
                                ' throws, the goods-out movement is not committed either.
                                Using trans As PersistentObjectTransaction = New PersistentObjectTransaction()
                                    creditMovements.Update()
                                    debitMovements.Update()
                                    trans.Commit()
                                    WriteLog("Stock Trans from " & Trim(atWh) & " - " & Trim(atSrcLo) & " - " & Trim(ProdCode) & " - " & Trim(atQty) & "... to " & Trim(atDestWh) & " - " & Trim(atLo) & " - " & Trim(DestProdCode) & " - " & Trim(StockTransQty) & " added", "No", "StockTrans", "SUCCESS", stdRef, "")
                                End Using
                            Catch SAEx As SageAccountingException
                                WriteLog("Stock Trans from " & Trim(atWh) & " - " & Trim(atSrcLo) & " - " & Trim(ProdCode) & " - " & Trim(atQty) & "... to " & Trim(atDestWh) & " - " & Trim(atLo) & " - " & Trim(DestProdCode) & " - " & Trim(StockTransQty) & " failed " + SAEx.Message, "Yes", "StockTrans", "FAIL", stdRef, "")
                                FailedTransferCount += 1
                            Catch ex As Exception
                                WriteLog("Stock Trans from " & Trim(atWh) & " - " & Trim(atSrcLo) & " - " & Trim(ProdCode) & " - " & Trim(atQty) & "... to " & Trim(atDestWh) & " - " & Trim(atLo) & " - " & Trim(DestProdCode) & " - " & Trim(StockTransQty) & " failed " + ex.Message, "Yes", "StockTrans", "FAIL", stdRef, "")
                                FailedTransferCount += 1
                            End Try
                        End If 'end in

                    End If
                Catch ex As Exception

                    WriteLog("Stock Trans error - " & ex.Message, "Yes", "StockTrans", "ERROR", stdRef, "")
                    FailedTransferCount += 1
                Finally

                    ' Revert to default warning settings
                    Sage.Accounting.Application.AllowableWarnings.DeleteAll(creditMovements)
                    Sage.Accounting.Application.AllowableWarnings.DeleteAll(debitMovements)

                    ' Dispose of objects
                    If creditMovements IsNot Nothing Then
                        DirectCast(creditMovements, Sage.ObjectStore.MetaDataObject).Dispose()
                    End If

                    If debitMovements IsNot Nothing Then
                        DirectCast(debitMovements, Sage.ObjectStore.MetaDataObject).Dispose()
                    End If

                    If creditItem IsNot Nothing Then
                        DirectCast(creditItem, Sage.ObjectStore.MetaDataObject).Dispose()
                    End If

                    If creditItems IsNot Nothing Then
                        DirectCast(creditItems, Sage.ObjectStore.PersistentObjectCollection).Dispose()
                    End If

                    If debitItem IsNot Nothing Then
                        DirectCast(debitItem, Sage.ObjectStore.MetaDataObject).Dispose()
                    End If

                    If debitItems IsNot Nothing Then
                        DirectCast(debitItems, Sage.ObjectStore.PersistentObjectCollection).Dispose()
                    End If

                    If creditViews IsNot Nothing Then
                        DirectCast(creditViews, Sage.ObjectStore.PersistentObjectCollection).Dispose()
                    End If

                    If creditView IsNot Nothing Then
                        DirectCast(creditView, Sage.ObjectStore.MetaDataObject).Dispose()
                    End If

                    If debitViews IsNot Nothing Then
                        DirectCast(debitViews, Sage.ObjectStore.PersistentObjectCollection).Dispose()
                    End If

                    If debitView IsNot Nothing Then
                        DirectCast(debitView, Sage.ObjectStore.MetaDataObject).Dispose()
                    End If

                    creditQuery = Nothing
                    debitQuery = Nothing
                End Try


            End While

            ' The reader is closed and the command disposed only after the loop ends normally; an
            ' exception escaping the loop goes straight to the catch below.
            StockTransDR.Close()
            StockTransCmd.Dispose()

            ' The summary is ERROR with the failure count when any row failed, and INFO otherwise.
            If FailedTransferCount > 0 Then
                WriteLog("Finished loading Stock Trans To Sage with " & FailedTransferCount.ToString & " errors.", "Yes", "StockTrans", "ERROR", "", "")
                txtMessage.Text = "Finished loading Stock Trans To Sage with " & FailedTransferCount.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Stock Trans To Sage", "No", "StockTrans", "INFO", "", "")
                txtMessage.Text = "Finished loading Stock Trans To Sage"
            End If


        Catch ex As Exception

            ' Reached for errors outside the per-row handler, such as opening the reader or
            ' advancing it; movements committed for earlier rows stay committed.
            WriteLog("Finished loading Stock Trans To Sage with errors, .Net Error: " & ex.Message, "Yes", "StockTrans", "ERROR", "", "")
            txtMessage.Text = "Finished loading Stock Trans To Sage with errors "

        End Try
        ' Performs garbage collection to release all Sage 200 components
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

#End Region

End Class
