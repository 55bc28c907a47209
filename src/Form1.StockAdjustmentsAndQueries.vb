' Imports stock adjustment rows from the StkAdjs worksheet of a configured Excel workbook into
' Sage stock, and builds the OLE DB commands that read that sheet and several others.
' UploadStockAdjsToSage gets an already-open command from ExcelStkAdjsConnection and reads it row
' by row. For each row it finds the stock item and its warehouse/bin location, then posts a
' goods-out or goods-in movement in its own persistent-object transaction. Each Excel*Connection
' function reads the workbook path from the Excel_File_Path app setting, picks a connection string
' by file extension, opens the connection and returns a command over one sheet. The caller then
' owns that connection and must close it through the command's Connection property.
Imports System.Data.OleDb
Imports System.IO
Imports Sage.Accounting.Stock
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Application
Imports Sage.ObjectStore

Partial Public Class Form1

    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "Stock Adjustments"

    ''' <summary>
    ''' Row-level failures are logged and counted without stopping the loop, so one bad row does not
    ''' block the rest. A row whose Product cell is blank or DBNull is skipped without being
    ''' counted, because Convert.ToString turns DBNull into an empty string. A negative Qty posts a
    ''' goods-out movement and any other value posts a goods-in movement, so a Qty of 0 goes down
    ''' the goods-in path.
    ''' </summary>
    Private Sub UploadStockAdjsToSage()
        Dim myStockCode As String
        ' Declared outside the Try and set to Nothing so the Finally block can test it before
        ' touching its connection.
        Dim mySageCmd As OleDbCommand = Nothing

        Try
            WriteLog("Starting Stock Adjustment process", "No", "StockAdjs", "INFO", "", "")

            ' declare objects and variables
            Dim myMovementBalances As New MovementBalances
            Dim myReference As String
            Dim mySecondReference As String
            Dim myBinName As String
            Dim myWarehouseName As String
            ' Counts failing rows for the closing message. Each failing row adds exactly one,
            ' because the inner posting Try and the row-level Catch are never both reached for the
            ' same row.
            Dim FailedAdjustmentsCounter As Integer = 0
            Dim myCostPrice As Double
            Dim myQty As Double

            ' The returned command already has its connection open. For an extension other than
            ' .XLS or .XLSX it is Nothing, so ExecuteReader throws and control jumps to the outer
            ' Catch, where no per-row counting happens.
            mySageCmd = ExcelStkAdjsConnection()

            Dim mySageData As OleDbDataReader
            mySageData = mySageCmd.ExecuteReader
            While mySageData.Read
                'Stock Adjustment
                Dim myWarehouses As New Warehouses
                Dim myStockGoodsOutMovementActivity As StockGoodsOutMovementActivity = Nothing
                Dim myStockGoodsInMovementActivity As StockGoodsInMovementActivity = Nothing
                Dim myStockItems As StockItems = Nothing
                Dim myStockItem As StockItem = Nothing
                Dim myStockItemsIn As StockItems = Nothing
                Dim myStockItemIn As StockItem = Nothing
                Dim wheresold As Sage.ObjectStore.Query = Nothing
                Dim wherebuy As Sage.ObjectStore.Query = Nothing
                Dim myBinItemWarehouseViews As Sage.Accounting.Stock.Views.BinItemWarehouseViews = Nothing
                Dim myBinItemWarehouseView As Sage.Accounting.Stock.Views.BinItemWarehouseView = Nothing
                Dim myBinItemWarehouseViewsIn As Sage.Accounting.Stock.Views.BinItemWarehouseViews = Nothing
                Dim myBinItemWarehouseViewIn As Sage.Accounting.Stock.Views.BinItemWarehouseView = Nothing
                Try

                    myStockCode = Trim(Convert.ToString(mySageData.Item("Product")))


                    'Locate stock code, read stock adjustment data from the excel and import data in sage
                    If Not myStockCode = "" Then

                        myQty = Convert.ToDouble(mySageData.Item("Qty"))
                        myReference = Convert.ToString(mySageData.Item("Ref"))
                        ' Every movement gets this fixed second reference, whatever the sheet
                        ' contains.
                        mySecondReference = "E2S"
                        myBinName = Trim(Convert.ToString(mySageData.Item("Bin")))
                        myWarehouseName = Trim(Convert.ToString(mySageData.Item("WH")))
                        Try
                            ' A missing or non-numeric CostPrice becomes 0 rather than failing the
                            ' row. Further down, 0 means use the item's average buying price.
                            myCostPrice = Convert.ToDouble(mySageData.Item("CostPrice"))
                        Catch ex As Exception
                            myCostPrice = 0
                        End Try

                        If myQty < 0 Then
                            ' Goods-out movements take a positive quantity, so the sign is
                            ' flipped: a Qty of -5 posts an out movement of 5.
                            myQty = 0 - myQty

                            ' create stock adjustment on the high level
                            myStockGoodsOutMovementActivity = New StockGoodsOutMovementActivity

                            myStockItems = New StockItems
                            ' The item is looked up by the trimmed Product code. Its PrimaryKey is
                            ' used on the next filter, so the lookup must succeed before the
                            ' location query can be built.
                            myStockItem = myStockItems.Item(myStockCode)


                            'Find sales location
                            wheresold = New Sage.ObjectStore.Query
                            ' The three filters together pin one item in one named warehouse and
                            ' bin. The names are trimmed sheet values and must match exactly.
                            wheresold.Filters.Add(New Sage.ObjectStore.Filter("ItemDbKey", myStockItem.PrimaryKey.GetDbKey))
                            wheresold.Filters.Add(New Sage.ObjectStore.Filter("Name", myWarehouseName))
                            wheresold.Filters.Add(New Sage.ObjectStore.Filter("BinName", myBinName))

                            myBinItemWarehouseViews = New Sage.Accounting.Stock.Views.BinItemWarehouseViews
                            myBinItemWarehouseViews.Find(wheresold)

                            ' Only the first matching location is used. An empty result leaves
                            ' Nothing and triggers the throw below, which the row-level Catch logs
                            ' as "Stock Adjustment error" and counts.
                            myBinItemWarehouseView = myBinItemWarehouseViews.First

                            If myBinItemWarehouseView Is Nothing Then
                                Throw New Exception("Failed to setup out transaction/location")
                            End If

                            'allow sales item to have no free stock
                            Dim myOutWarning1 As Type
                            Dim myOutWarning2 As Type
                            Dim myOutWarning3 As Type
                            Dim myOutWarning4 As Type
                            Dim myOutWarning5 As Type
                            Dim myOutWarning6 As Type
                            Dim myOutWarning7 As Type
                            ' Nine exception types are gathered here, all about free stock,
                            ' holding levels and identical credit/debit codes, for registration
                            ' against this one activity.
                            Dim myOutWarning8 As Type = GetType(InsufficientFreeStockException)
                            Dim myOutWarning9 As Type = GetType(IdenticalCreditDebitCodesException)


                            myOutWarning1 = GetType(QuantityExceedsFreeStockAvailableException)
                            myOutWarning2 = GetType(StockItemHasNoFreeStockException)
                            myOutWarning3 = GetType(StockItemHoldingBelowMinimumLevelException)
                            myOutWarning4 = GetType(StockItemHoldingBelowReorderLevelException)
                            myOutWarning5 = GetType(StockItemHoldingInsufficientException)
                            myOutWarning6 = GetType(StockItemHoldingInsufficientReduceQuantityException)
                            myOutWarning7 = GetType(StockLevelBelowZeroException)

                            ' Each Add is keyed by this activity instance. That lets the Finally
                            ' block remove exactly these entries with DeleteAll for the same
                            ' object once the row is done.
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning1)
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning2)
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning3)
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning4)
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning5)
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning6)
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning7)
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning8)
                            AllowableWarnings.Add(myStockGoodsOutMovementActivity, myOutWarning9)


                            myStockGoodsOutMovementActivity.StockItem = myStockItem
                            myStockGoodsOutMovementActivity.Location = myBinItemWarehouseView.BinItem
                            myStockGoodsOutMovementActivity.Quantity = myQty
                            ' The time part is dropped so the movement carries today's date only.
                            myStockGoodsOutMovementActivity.ActivityDate = Date.Now().Date   'future date cause errors
                            myStockGoodsOutMovementActivity.Reference = Trim(myReference)  'max char 15
                            myStockGoodsOutMovementActivity.SecondReference = Trim(mySecondReference)  'max char 15

                            ' A cost of 0 falls back to the item's AverageBuyingPrice for both
                            ' cost and issue price. For example, a blank CostPrice gives the
                            ' average price, while a CostPrice of 12.5 sets both prices to 12.5.
                            If myCostPrice = 0 Then
                                myStockGoodsOutMovementActivity.CostPrice = myStockItem.AverageBuyingPrice
                                myStockGoodsOutMovementActivity.IssuePrice = myStockItem.AverageBuyingPrice
                            Else
                                myStockGoodsOutMovementActivity.CostPrice = myCostPrice
                                myStockGoodsOutMovementActivity.IssuePrice = myCostPrice
                            End If

                            Try
                                ' Update runs inside the transaction. Commit is reached only if
                                ' Update returns without throwing, and the Using block disposes
                                ' the transaction on both paths.
                                Using myPersistentObjectTransaction As New PersistentObjectTransaction

                                    myStockGoodsOutMovementActivity.Update()

                                    myPersistentObjectTransaction.Commit()


                                    ' The success line is written only after Commit returns,
                                    ' inside the Using block.
                                    WriteLog("Stock Adjustment out from " & Trim(myWarehouseName) & " - " & Trim(myBinName) & " - " & Trim(myStockCode) & " - " & Trim(myQty) & " added", "No", "StockAdjs", "SUCCESS", myStockCode, "")
                                End Using


                            Catch ex As SageAccountingException
                                'Log error and move on to the next
                                WriteLog("Stock Adjustment out from " & Trim(myWarehouseName) & " - " & Trim(myBinName) & " - " & Trim(myStockCode) & " - " & Trim(myQty) & " failed " & ex.Message, "Yes", "StockAdjs", "FAIL", myStockCode, "")
                                ' Update failures are handled here, so the row-level Catch is not
                                ' reached and the row is counted once. Out-movement failures are
                                ' logged with the FAIL status.
                                FailedAdjustmentsCounter += 1
                            Catch ex As Exception
                                'Log error and move on to the next
                                WriteLog("Stock Adjustment out from " & Trim(myWarehouseName) & " - " & Trim(myBinName) & " - " & Trim(myStockCode) & " - " & Trim(myQty) & " failed " & ex.Message, "Yes", "StockAdjs", "FAIL", myStockCode, "")
                                FailedAdjustmentsCounter += 1
                            End Try

                        Else

                            ' create stock adjustment on the high level
                            myStockGoodsInMovementActivity = New StockGoodsInMovementActivity

                            myStockItemsIn = New StockItems
                            ' Mirrors the goods-out lookup with separate variables. The Finally
                            ' block disposes each set independently, and only one set is populated
                            ' on any row.
                            myStockItemIn = myStockItemsIn.Item(myStockCode)


                            'Find purchase location
                            wherebuy = New Sage.ObjectStore.Query
                            wherebuy.Filters.Add(New Sage.ObjectStore.Filter("ItemDbKey", myStockItemIn.PrimaryKey.GetDbKey))
                            wherebuy.Filters.Add(New Sage.ObjectStore.Filter("Name", myWarehouseName))
                            wherebuy.Filters.Add(New Sage.ObjectStore.Filter("BinName", myBinName))


                            myBinItemWarehouseViewsIn = New Sage.Accounting.Stock.Views.BinItemWarehouseViews
                            myBinItemWarehouseViewsIn.Find(wherebuy)

                            ' As with goods out, an empty location search throws and the row is
                            ' counted by the row-level Catch.
                            myBinItemWarehouseViewIn = myBinItemWarehouseViewsIn.First

                            If myBinItemWarehouseViewIn Is Nothing Then
                                Throw New Exception("Failed to setup in transaction/location")
                            End If

                            'overstock is stock goes to the maxinum level
                            Dim myInWarning1 As Type

                            ' The goods-in path registers only two allowable types, exceeding the
                            ' maximum holding and identical credit/debit codes. None of the
                            ' free-stock or low-level types used for goods out are included.
                            Dim myinWarning9 As Type = GetType(IdenticalCreditDebitCodesException)

                            myInWarning1 = GetType(StockItemHoldingExceedsMaximumException)

                            AllowableWarnings.Add(myStockGoodsInMovementActivity, myInWarning1)

                            AllowableWarnings.Add(myStockGoodsInMovementActivity, myinWarning9)

                            myStockGoodsInMovementActivity.StockItem = myStockItemIn
                            myStockGoodsInMovementActivity.Location = myBinItemWarehouseViewIn.BinItem
                            myStockGoodsInMovementActivity.Quantity = myQty
                            myStockGoodsInMovementActivity.ActivityDate = Date.Now().Date   'future date cause errors
                            myStockGoodsInMovementActivity.Reference = Trim(myReference)  'max char 15
                            myStockGoodsInMovementActivity.SecondReference = Trim(mySecondReference)  'max char 15

                            ' Unlike goods out, only CostPrice is set here. The same
                            ' zero-means-average rule applies.
                            If myCostPrice = 0 Then
                                myStockGoodsInMovementActivity.CostPrice = myStockItemIn.AverageBuyingPrice
                            Else
                                myStockGoodsInMovementActivity.CostPrice = myCostPrice
                            End If

                            Try
                                Using myPersistentObjectTransaction As New PersistentObjectTransaction

                                    myStockGoodsInMovementActivity.Update()

                                    myPersistentObjectTransaction.Commit()
                                    WriteLog("Stock Adjustment in to " & Trim(myWarehouseName) & " - " & Trim(myBinName) & " - " & Trim(myStockCode) & " - " & Trim(myQty) & " added", "No", "StockAdjs", "SUCCESS", myStockCode, "")
                                End Using

                            Catch ex As SageAccountingException
                                'Log error and move on to the next
                                WriteLog("Stock Adjustment in to " & Trim(myWarehouseName) & " - " & Trim(myBinName) & " - " & Trim(myStockCode) & " - " & Trim(myQty) & " failed " & ex.Message, "Yes", "StockAdjs", "ERROR", myStockCode, "")
                                ' Goods-in failures are logged with the ERROR status, unlike FAIL
                                ' on the out path. Anything that filters the log by status must
                                ' allow for both.
                                FailedAdjustmentsCounter += 1
                            Catch ex As Exception
                                'Log error and move on to the next
                                WriteLog("Stock Adjustment in to " & Trim(myWarehouseName) & " - " & Trim(myBinName) & " - " & Trim(myStockCode) & " - " & Trim(myQty) & " failed " & ex.Message, "Yes", "StockAdjs", "ERROR", myStockCode, "")
                                FailedAdjustmentsCounter += 1
                            End Try

                        End If

                    End If


                Catch ex As Exception
                    ' Reached for conversion errors, the item lookup, a missing location and
                    ' anything else thrown before the posting Try. The code passed may be empty if
                    ' the Product cell itself failed to convert.
                    WriteLog("Stock Adjustment error - " & ex.Message, "Yes", "StockAdjs", "ERROR", myStockCode, "")
                    FailedAdjustmentsCounter += 1
                Finally
                    ' Both DeleteAll calls run whichever branch was taken. On any row at least one
                    ' argument is Nothing, and both are Nothing for a skipped blank-Product row.
                    AllowableWarnings.DeleteAll(myStockGoodsOutMovementActivity)
                    AllowableWarnings.DeleteAll(myStockGoodsInMovementActivity)
                    ' Each object is disposed only if this row created it, because any branch may
                    ' have thrown before its objects were assigned.
                    If Not myStockGoodsOutMovementActivity Is Nothing Then
                        myStockGoodsOutMovementActivity.Dispose()
                    End If
                    If Not myStockGoodsInMovementActivity Is Nothing Then
                        myStockGoodsInMovementActivity.Dispose()
                    End If
                    If Not myStockItem Is Nothing Then
                        myStockItem.Dispose()
                    End If
                    If Not myStockItems Is Nothing Then
                        myStockItems.Dispose()
                    End If
                    If Not myStockItemIn Is Nothing Then
                        myStockItemIn.Dispose()
                    End If
                    If Not myStockItemsIn Is Nothing Then
                        myStockItemsIn.Dispose()
                    End If

                    If Not myBinItemWarehouseViews Is Nothing Then
                        myBinItemWarehouseViews.Dispose()
                    End If

                    If Not myBinItemWarehouseView Is Nothing Then
                        myBinItemWarehouseView.Dispose()
                    End If

                    If Not myBinItemWarehouseViewsIn Is Nothing Then
                        myBinItemWarehouseViewsIn.Dispose()
                    End If

                    If Not myBinItemWarehouseViewIn Is Nothing Then
                        myBinItemWarehouseViewIn.Dispose()
                    End If

                    ' The Query objects are only dereferenced here, not disposed.
                    wheresold = Nothing
                    wherebuy = Nothing


                End Try
            End While

            ' Closes the reader and the workbook connection and disposes the command once all rows
            ' are read. This is skipped when the outer Catch is taken; Finally then closes the
            ' connection.
            mySageData.Close()
            ' The connection was created inside ExcelStkAdjsConnection and is reachable only
            ' through the command, so it is closed through mySageCmd.Connection.
            mySageCmd.Connection.Close()
            mySageCmd.Dispose()

            ' The summary depends only on the row counter. For example, three failing rows produce
            ' "with 3 errors", both in the log and in txtMessage.
            If FailedAdjustmentsCounter > 0 Then
                WriteLog("Finished loading Stock Adjustment To Sage with " & FailedAdjustmentsCounter.ToString & " errors.", "Yes", "StockAdjs", "ERROR", "", "")
                txtMessage.Text = "Finished loading Stock Adjustment To Sage with " & FailedAdjustmentsCounter.ToString & " errors. Check log file."
            Else

                WriteLog("Finished loading Stock Adjustment To Sage", "No", "StockAdjs", "INFO", "", "")
                txtMessage.Text = "Finished loading Stock Adjustment To Sage"
            End If

        Catch ex As Exception
            ' Reached when the command is Nothing, the reader cannot be opened or read, or the
            ' closing steps throw. Rows already posted before such a failure stay posted.
            WriteLog("Finished loading Stock Adjustment To Sage with errors, .Net Error: " & ex.Message, "Yes", "StockAdjs", "ERROR", "", "")
            txtMessage.Text = "Finished loading Stock Adjustment To Sage with errors "
        Finally
            ' This may close a connection already closed above. OleDbConnection.Close can be
            ' called again on a closed connection without raising an error.
            If mySageCmd IsNot Nothing AndAlso mySageCmd.Connection IsNot Nothing Then mySageCmd.Connection.Close()
        End Try


        ' Two collect-then-wait rounds run back to back. Objects whose finalizers ran in the first
        ' round become collectable in the second.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Return
    End Sub

#End Region

#Region "Excel Connection Strings"

    ''' <summary>
    ''' Builds an open command over the Customers sheet. The Excel_File_Path setting must exist,
    ''' because a missing key makes Get return Nothing and the ToString call throw. The extension is
    ''' upper-cased first, so ".xlsx" and ".XLSX" both match.
    ''' </summary>
    Protected Function ExcelCustomerConnection() As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand

        ' .XLS selects Excel 8.0 and .XLSX selects Excel 12.0, both through the ACE 12.0 OLE DB
        ' provider. IMEX=1 makes the provider read mixed-type columns as text.
        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            ' The connection is opened here and never closed in this function. Whoever uses the
            ' returned command must close it through its Connection property.
            myExcelConnection.Open()

            ' The "$" suffix makes the provider treat the name as a whole worksheet, so every used
            ' row of the Customers sheet is returned.
            mySageCmd = New OleDbCommand("SELECT * FROM [Customers$]", myExcelConnection)

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [Customers$]", myExcelConnection2007)

        Else
            ' Any other extension, such as .xlsm, .csv or none at all, is logged and yields
            ' Nothing, and the caller must check for that before executing.
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "Customers", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelCustomerConnection = mySageCmd

    End Function

    ''' <summary>
    ''' Same pattern as the customer connection, but over the Suppliers sheet and logged under the
    ''' Suppliers category.
    ''' </summary>
    Protected Function ExcelSupplierConnection() As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand

        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            myExcelConnection.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [Suppliers$]", myExcelConnection)

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [Suppliers$]", myExcelConnection2007)

        Else
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "Suppliers", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelSupplierConnection = mySageCmd

    End Function

    ''' <summary>
    ''' Same pattern over the Products sheet. Each call opens a new connection to the workbook.
    ''' </summary>
    Protected Function ExcelProductConnection() As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand

        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            myExcelConnection.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [Products$]", myExcelConnection)

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [Products$]", myExcelConnection2007)

        Else
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "Products", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelProductConnection = mySageCmd

    End Function

    ''' <summary>
    ''' Same pattern over the Stktrans sheet, with failures logged under StockTrans.
    ''' </summary>
    Protected Function ExcelStkTransConnection() As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand

        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            myExcelConnection.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [Stktrans$]", myExcelConnection)

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [Stktrans$]", myExcelConnection2007)

        Else
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "StockTrans", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelStkTransConnection = mySageCmd

    End Function

    ''' <summary>
    ''' Supplies the command read by UploadStockAdjsToSage. That sheet needs Product, Qty, Ref, Bin
    ''' and WH columns, and optionally CostPrice, for the row reads there to succeed.
    ''' </summary>
    Protected Function ExcelStkAdjsConnection() As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand

        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            myExcelConnection.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [StkAdjs$]", myExcelConnection)

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySageCmd = New OleDbCommand("SELECT * FROM [StkAdjs$]", myExcelConnection2007)

        Else
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "StockAdjs", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelStkAdjsConnection = mySageCmd

    End Function

    Protected Function ExcelJournalsHeaderConnection() As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand

        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            myExcelConnection.Open()

            ' DISTINCT returns one row per Ref and Date pair rather than per line. A Ref that
            ' appears with two different dates therefore yields two header rows.
            mySageCmd = New OleDbCommand("SELECT distinct Ref, Date FROM [Journals$]", myExcelConnection)

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySageCmd = New OleDbCommand("SELECT distinct Ref, Date FROM [Journals$]", myExcelConnection2007)

        Else
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "Journals", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelJournalsHeaderConnection = mySageCmd

    End Function

    ''' <summary>
    ''' Returns the command for all Journals lines with one Ref, meant to pair with a Ref taken from
    ''' the header query.
    ''' </summary>
    Protected Function ExcelJournalsDetailConnection(ByVal InvRef As String) As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand
        Dim mySQLString As String

        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            myExcelConnection.Open()

            ' OLE DB binds "?" placeholders by position, so the parameter name is not used for
            ' matching. A Nothing InvRef is sent as an empty string, which matches only rows whose
            ' Ref is an empty string.
            mySQLString = "SELECT * FROM [Journals$] WHERE Ref = ? "
            mySageCmd = New OleDbCommand(mySQLString, myExcelConnection)
            mySageCmd.Parameters.AddWithValue("@Ref", If(InvRef, ""))

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySQLString = "SELECT * FROM [Journals$] WHERE Ref = ? "
            mySageCmd = New OleDbCommand(mySQLString, myExcelConnection2007)
            mySageCmd.Parameters.AddWithValue("@Ref", If(InvRef, ""))

        Else
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "Journals", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelJournalsDetailConnection = mySageCmd

    End Function

    Protected Function ExcelInterJournalsHeaderConnection() As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand

        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            myExcelConnection.Open()

            ' Groups the InterJournals lines by Company, Ref and Date and sums Value into a
            ' same-named column. For example, two lines for company C1, ref J1, one date, worth
            ' 100 and -40, become one header row with Value 60.
            mySageCmd = New OleDbCommand("SELECT Company, Ref, Date, sum(Value) as [Value] FROM [InterJournals$] GROUP BY Company, Ref, Date", myExcelConnection)

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySageCmd = New OleDbCommand("SELECT Company, Ref, Date, sum(Value) as [Value] FROM [InterJournals$] GROUP BY Company, Ref, Date", myExcelConnection2007)

        Else
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "InterJournals", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelInterJournalsHeaderConnection = mySageCmd

    End Function

    ''' <summary>
    ''' Returns the InterJournals lines for one Company and Ref pair. Date is not filtered, so lines
    ''' with the same pair but different dates come back together.
    ''' </summary>
    Protected Function ExcelInterJournalsDetailConnection(ByVal Company As String, ByVal InvRef As String) As OleDbCommand

        'Open Excel to get Data
        Dim myExcelFilePath As String = Trim(Configuration.ConfigurationManager.AppSettings.Get("Excel_File_Path").ToString)
        Dim myExcelFileExtension As String = Path.GetExtension(myExcelFilePath).ToUpper

        Dim mySageCmd As OleDbCommand
        Dim mySQLString As String

        If myExcelFileExtension = ".XLS" Then
            Dim myExcelConnStr As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 8.0;IMEX=1'"

            Dim myExcelConnection As New OleDbConnection(myExcelConnStr)
            myExcelConnection.Open()

            mySQLString = "SELECT * FROM [InterJournals$] WHERE Company = ? AND Ref = ? "
            mySageCmd = New OleDbCommand(mySQLString, myExcelConnection)
            ' Because binding is positional, Company must be added before Ref to match the
            ' placeholder order. Swapping these two lines would swap the filters.
            mySageCmd.Parameters.AddWithValue("@Company", If(Company, ""))
            mySageCmd.Parameters.AddWithValue("@Ref", If(InvRef, ""))

        ElseIf myExcelFileExtension = ".XLSX" Then
            Dim myExcelConnStr2007 As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & myExcelFilePath & ";Extended Properties='Excel 12.0;IMEX=1'"

            Dim myExcelConnection2007 As New OleDbConnection(myExcelConnStr2007)
            myExcelConnection2007.Open()

            mySQLString = "SELECT * FROM [InterJournals$] WHERE Company = ? AND Ref = ? "
            mySageCmd = New OleDbCommand(mySQLString, myExcelConnection2007)
            mySageCmd.Parameters.AddWithValue("@Company", If(Company, ""))
            mySageCmd.Parameters.AddWithValue("@Ref", If(InvRef, ""))

        Else
            WriteLog("This File Version is not Supported : " & myExcelFilePath & "", "Yes", "InterJournals", "ERROR", "", "")
            mySageCmd = Nothing
        End If

        ExcelInterJournalsDetailConnection = mySageCmd

    End Function

#End Region

End Class
