' Reads purchase credit notes and bills of materials from Excel worksheets through OLE DB and
' writes them into Sage, working one header row at a time. For credits, each accepted header opens
' its own purchase batch, each matching detail row becomes a credit-note item, and each item's
' nominal analysis comes from the nominal sheet. The batch is committed only when every detail row
' passed validation. For BOMs, each header becomes a BOM record filled with component lines and
' optional operation lines from its detail rows, then saved and activated. Both routines share
' LoadLimit, WriteLog and txtMessage, stop taking records past LoadLimit, and force two garbage
' collections at the end.
Imports System
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports Sage.Accounting
Imports Sage.Accounting.Exceptions
Imports Sage.Accounting.Banking
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.NominalLedger
Imports Sage.Manufacturing.BusinessObjects

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads every header row from ExcelPCHeaderConnection. A header with an empty InvRef, or a
    ''' null AccountRef or Date, is skipped and is not counted. Each accepted header within
    ''' LoadLimit becomes one batch holding one credit note per matching detail row. Only commit
    ''' failures add to ErrorTotal. Any exception that escapes the loop ends the whole run and is
    ''' logged by the outer catches.
    ''' </summary>
    Public Sub UploadPOCreditsToSage()
        Dim POReference As String
        Dim PODetailValue As Double
        Dim PODetailVAT As Double
        Dim POTotal As Double
        Dim POSPLTotal As Double
        Dim POLine As Integer
        ' Carries the header's AccountRef into the detail and nominal queries, the supplier fetch
        ' and the commit log lines.
        Dim SupplierReference As String = Nothing
        Dim SecondReference As String
        Dim Narrative As String
        Dim NominalCode As String
        Dim CC As String
        Dim Dept As String
        ' ValidHeader is decided per header row. ValidDetail is set per credit and cleared by any
        ' failing detail row. DetailData records whether the detail query opened.
        Dim ValidHeader As Boolean = False
        Dim ValidDetail As Boolean = False
        Dim DetailData As Boolean = False
        ' Created once per accepted header and reused for every item, update and the final commit
        ' of that credit.
        Dim POBatch As PendingPurchaseUnspecifiedBatchEntry = Nothing
        Dim PCCredit As PurchaseCreditNoteInstrument = Nothing
        Dim POSPLBatchItem As PendingPurchaseCreditNoteBatchItem
        Dim POSPLHeader As PendingPurchaseCreditNoteBatchEntry
        Try
            WriteLog("Starting Loading Purchase Credits To Sage", "No", "PurchaseCredits", "INFO", "", "")
            Dim ErrorTotal As Integer = 0
            Dim ProgressTotal As Integer = 0
            Dim TotalRecords As Integer = 0
            ' Counts nominal rows within one detail row. Row 1 fills the credit's existing first
            ' nominal analysis item, and higher numbers add new items.
            Dim NomLines As Integer = 1
            Dim PCHeader As OleDbCommand = ExcelPCHeaderConnection()
            Dim PCHeaderReader As OleDbDataReader = PCHeader.ExecuteReader()
            ' An empty header sheet goes straight to the finishing message, with ErrorTotal still
            ' 0.
            If PCHeaderReader.HasRows Then
                Do While PCHeaderReader.Read()
                    ' Reset for each row, so one rejected header does not block the next.
                    ValidHeader = True
                    '         'Begin Header validation 
                    If PCHeaderReader("InvRef") Is DBNull.Value Or PCHeaderReader("InvRef").ToString = "" Then
                        ValidHeader = False
                    End If
                    If PCHeaderReader("AccountRef") Is DBNull.Value Then
                        ValidHeader = False
                    End If
                    If PCHeaderReader("Date") Is DBNull.Value Then
                        ValidHeader = False
                    End If
                    '            'End Header validation 
                    If ValidHeader Then
                        ' Assign Values
                        POReference = Strings.Left(System.Convert.ToString(PCHeaderReader("InvRef")), 30)
                        SupplierReference = PCHeaderReader("AccountRef")
                        ' Only accepted headers advance TotalRecords. With LoadLimit 3, the first
                        ' three valid headers load. The fourth sees TotalRecords = 3 and logs the
                        ' limit message, and later ones are skipped without a log line.
                        If TotalRecords < LoadLimit Then
                            ' A fresh batch per header, expecting exactly one item.
                            POBatch = PurchaseModuleFactory.Factory.Fetch().Batches.AddNew()
                            POBatch.BatchTitle = "Credit Batch " + POReference + ""
                            POBatch.BatchType = TradingAccountEntryTypeEnum.PendingPurchaseCreditNoteBatch
                            POBatch.ExpectedBatchItemCount = 1
                            POLine = PCHeaderReader("Lines")
                            POSPLTotal = PCHeaderReader("NETTot")
                            PODetailVAT = PCHeaderReader("VATTot")
                            ' For example, NETTot 100 and VATTot 20 give an expected batch total
                            ' of 120.
                            POTotal = POSPLTotal + PODetailVAT
                            POBatch.ExpectedBatchTotal = POTotal
                            POBatch.CreationDate = Date.Today
                            POBatch.BatchUserName = Sage.Accounting.Application.ActiveUserName
                            POBatch.UserNumber = Sage.Accounting.Application.ActiveUserNumber
                            POBatch.Update()
                            ' The entry is cast to the credit-note entry type, matching the
                            ' BatchType set above.
                            POSPLHeader = CType(POBatch.SpecifiedEntry, PendingPurchaseCreditNoteBatchEntry)
                            ' Read in PC Detail for current PC from Excel
                            Dim PCDetail As OleDbCommand = ExcelPCDetailConnection(POReference, SupplierReference)
                            Dim PCDetailReader As OleDbDataReader
                            ' If the detail query throws, DetailData stays False, so no items are
                            ' added. The batch already saved by POBatch.Update above is left
                            ' uncommitted, and the header still counts toward TotalRecords.
                            Try
                                PCDetailReader = PCDetail.ExecuteReader()
                                DetailData = True
                            Catch ex As Exception
                                DetailData = False
                                PCDetail.Dispose()
                                WriteLog("Purchase Batch Credit " & POReference & " Error getting data from Excel - numeric format ", "Yes", "PurchaseCredits", "ERROR", POReference, "")
                                txtMessage.Text = "Purchase Batch Credit " & POReference & " Error getting data from Excel - numeric format"
                            End Try
                            If DetailData = True Then
                                ' Starts True for each credit. Once a row fails, it stays False:
                                ' later rows of this credit add no items, and the batch is not
                                ' committed.
                                ValidDetail = True
                                Do While PCDetailReader.Read()
                                    ' The detail and nominal queries match InvRef and AccountRef
                                    ' only: rows of another Date belong to that date's own header.
                                    If Not PCDetailReader("Date").Equals(PCHeaderReader("Date")) Then Continue Do
                                    '         'Begin detail validation 
                                    'Column C
                                    If Strings.Left(System.Convert.ToString(PCDetailReader("ExtRef")), 30) Is DBNull.Value Then
                                        SecondReference = ""
                                    Else
                                        SecondReference = Strings.Left(System.Convert.ToString(PCDetailReader("ExtRef")), 30)
                                    End If
                                    ' Each missing field is logged separately, so one row can log
                                    ' up to three errors. txtMessage ends up showing the last one.
                                    If PCDetailReader("VATAmount") Is DBNull.Value Then
                                        WriteLog("Error loading Purchase Batch Credits To Sage - missing VATAmount", "Yes", "PurchaseCredits", "ERROR", POReference, "")
                                        txtMessage.Text = "Error loading Purchase Batch Credits To Sage - missing VATAmount"
                                        ValidDetail = False
                                    End If
                                    If PCDetailReader("Value") Is DBNull.Value Then
                                        WriteLog("Error loading Purchase Batch Credits To Sage  - missing Value", "Yes", "PurchaseCredits", "ERROR", POReference, "")
                                        txtMessage.Text = "Error loading Purchase Batch Credits To Sage - missing Value"
                                        ValidDetail = False
                                    End If
                                    If PCDetailReader("TaxCode") Is DBNull.Value Then
                                        WriteLog("Error loading Purchase Batch Credits To Sage - missing TaxCode", "Yes", "PurchaseCredits", "ERROR", POReference, "")
                                        txtMessage.Text = "Error loading Purchase Batch Credits To Sage - missing TaxCode"
                                        ValidDetail = False
                                    End If
                                    '            'End detail validation 
                                    If ValidDetail = True Then
                                        ' Every valid detail row gets its own batch item and
                                        ' credit-note instrument inside this one batch.
                                        POSPLBatchItem = CType(POSPLHeader.CreateBatchItem(), PendingPurchaseCreditNoteBatchItem)
                                        PCCredit = POSPLBatchItem.Instrument
                                        ' These two flags stop the credit from throwing when it
                                        ' exceeds the supplier's credit limit or has zero goods
                                        ' with tax.
                                        PCCredit.SuppressExceedsCreditLimitException = True
                                        PCCredit.SuppressZeroGoodsTaxException = True
                                        ' The supplier is fetched again for each detail row, using
                                        ' the header's AccountRef.
                                        Dim CreditSupplier As Supplier = SupplierFactory.Factory.Fetch(SupplierReference)
                                        PCCredit.Supplier = CreditSupplier
                                        PCCredit.InstrumentNo = POReference
                                        PCCredit.SecondReferenceNo = SecondReference
                                        ' The credit date comes from the header, which the date
                                        ' filter above keeps equal to the detail row's Date.
                                        PCCredit.InstrumentDate = PCHeaderReader("Date")
                                        PCCredit.NetValue = CDbl(PCDetailReader("Value"))
                                        PCCredit.TaxValue = CDbl(PCDetailReader("VATAmount"))
                                        ' Get the TAX Rate information
                                        Dim TaxRate As Sage.Accounting.TaxModule.TaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(CStr(PCDetailReader("TaxCode")))))
                                        ' When no tax code matches, the first tax analysis item
                                        ' keeps its existing values, while NetValue and TaxValue
                                        ' are still set above.
                                        If TaxRate IsNot Nothing Then
                                            ' Only the first tax analysis item is filled. Its
                                            ' goods and tax equal the detail row's Value and
                                            ' VATAmount.
                                            Dim TaxAnalysisItem As Sage.Accounting.TradeLedger.TaxAnalysisItem = PCCredit.TaxAnalysisItems.First
                                            TaxAnalysisItem.TaxCode = TaxRate
                                            TaxAnalysisItem.Goods = CDbl(PCDetailReader("Value"))
                                            TaxAnalysisItem.TaxAmount = CDbl(PCDetailReader("VATAmount"))
                                        End If
                                        ' Read in PC Nominals from Excel for this detail record
                                        ' The nominal query takes the same reference and supplier
                                        ' for every detail row. So each detail row of one credit
                                        ' reads the same set of nominal rows.
                                        Dim PCNominal As OleDbCommand = ExcelPCNominalConnection(POReference, SupplierReference)
                                        Dim PCNominalReader As OleDbDataReader = PCNominal.ExecuteReader()
                                        ' Reset for each detail row, so that detail row's first
                                        ' nominal row fills item 0 again.
                                        NomLines = 1
                                        Do While PCNominalReader.Read()
                                            ' Same date filter as the detail rows, so only nominal
                                            ' rows of this header's date are used.
                                            If Not PCNominalReader("Date").Equals(PCHeaderReader("Date")) Then Continue Do
                                            'Column A 
                                            If PCNominalReader("NomCode") Is DBNull.Value Then
                                                NominalCode = ""
                                            Else
                                                ' Each code is cut to 8 characters and trimmed
                                                ' before it is used as a filter.
                                                NominalCode = Trim(Strings.Left(CStr(PCNominalReader("NomCode")), 8))
                                            End If
                                            'Column B 
                                            If PCNominalReader("CC") Is DBNull.Value Then
                                                CC = ""
                                            Else
                                                CC = Trim(Strings.Left(CStr(PCNominalReader("CC")), 8))
                                            End If
                                            'Column C  
                                            If PCNominalReader("Dept") Is DBNull.Value Then
                                                Dept = ""
                                            Else
                                                Dept = Trim(Strings.Left(CStr(PCNominalReader("Dept")), 8))
                                            End If
                                            ' The lookup filters on nominal code, cost centre and
                                            ' department together, so the nominal account must
                                            ' match all three.
                                            Dim NewNominalQuery As NominalCodes = NominalCodesFactory.Factory.CreateNew()
                                            NewNominalQuery.Query.Filters.Add(New Sage.ObjectStore.Filter("Reference", NominalCode))
                                            NewNominalQuery.Query.Filters.Add(New Sage.ObjectStore.Filter("CostCentreCode", CC))
                                            NewNominalQuery.Query.Filters.Add(New Sage.ObjectStore.Filter("DepartmentCode", Dept))
                                            ' The credit already holds one nominal analysis item,
                                            ' so the first row reuses item 0 and later rows add
                                            ' new ones.
                                            If NomLines = 1 Then
                                                Dim NominalItemAnalysis As Sage.Accounting.TradeLedger.NominalAnalysisItem = PCCredit.NominalAnalysisItems(0)
                                                Try
                                                    ' If no nominal matches, First throws. The error is
                                                    ' logged, the credit is not committed, and the line
                                                    ' is logged with an empty Narrative.
                                                    NominalItemAnalysis.NominalSpecification = NewNominalQuery.First.NominalSpecification
                                                    ' Narrative is "PC / ", then the supplier reference,
                                                    ' a space and the trimmed Details cell. This branch
                                                    ' stores it at full length.
                                                    Narrative = "PC / " & CreditSupplier.Reference & " " & Trim(PCNominalReader("Details"))
                                                    NominalItemAnalysis.Narrative = Narrative
                                                Catch ex As Exception
                                                    WriteLog("Nominal information is not valid", "Yes", "PurchaseCredits", "ERROR", POReference, "")
                                                    If NewNominalQuery.First Is Nothing Then ValidDetail = False
                                                    Narrative = ""
                                                End Try
                                                ' Amount is set even after a failed lookup. A null
                                                ' Value makes CDbl throw, and the outer catch ends
                                                ' the run.
                                                PODetailValue = CDbl(PCNominalReader("Value"))
                                                NominalItemAnalysis.Amount = PODetailValue
                                                ' After a lookup failure, this info line carries an
                                                ' empty Narrative.
                                                WriteLog("Batch added " & Narrative, "No", "PurchaseCredits", "INFO", POReference, "")
                                            Else
                                                ' Second and later nominal rows add an item, and
                                                ' their narrative is cut to 60 characters.
                                                Dim NominalItemAnalysis As Sage.Accounting.TradeLedger.NominalAnalysisItem = PCCredit.NominalAnalysisItems.AddNew()
                                                Try
                                                    NominalItemAnalysis.NominalSpecification = NewNominalQuery.First.NominalSpecification
                                                    Narrative = "PC / " & CreditSupplier.Reference & " " & Trim(PCNominalReader("Details"))
                                                    NominalItemAnalysis.Narrative = Strings.Left(Narrative, 60)
                                                Catch ex As Exception
                                                    WriteLog("Nominal information is not valid", "Yes", "PurchaseCredits", "ERROR", POReference, "")
                                                    If NewNominalQuery.First Is Nothing Then ValidDetail = False
                                                    Narrative = ""
                                                End Try
                                                PODetailValue = CDbl(PCNominalReader("Value"))
                                                NominalItemAnalysis.Amount = PODetailValue
                                                WriteLog("Batch added " & Narrative, "No", "PurchaseCredits", "INFO", POReference, "")
                                            End If
                                            NomLines = NomLines + 1
                                        Loop
                                        ' Closed before the next detail row reopens the same
                                        ' nominal query.
                                        PCNominalReader.Close() : PCNominal.Dispose()
                                        ' Credits are stored as not authorised.
                                        PCCredit.Authorised = Sage.Accounting.AuthorisationTypeEnum.NotAuthorised
                                        ' The item is saved and added to the entry's items, then
                                        ' the item, entry and batch are updated in that order.
                                        ' This persists each credit in the batch before the next
                                        ' detail row is read.
                                        POSPLBatchItem.SaveItem()
                                        POSPLHeader.PurchaseBatchItems.Add(POSPLBatchItem)
                                        POSPLBatchItem.Update()
                                        POSPLHeader.Update()
                                        POBatch.Update()
                                    End If
                                Loop
                                ' The nominal reader and command were already closed per row. This
                                ' releases the detail query once all its rows are read.
                                PCDetailReader.Close() : PCDetail.Dispose()
                                ' Commit runs only when the detail query opened and no detail row
                                ' or nominal lookup cleared ValidDetail. Otherwise nothing is
                                ' logged here.
                                If ValidDetail = True Then
                                    WriteLog("Post Credit transaction started", "No", "PurchaseCredits", "INFO", POReference, "")
                                    Try
                                        ' Sage and .NET commit failures are both logged and
                                        ' counted. The loop then moves on to the next header.
                                        POBatch.Commit()
                                        WriteLog("Purchase Credit " & SupplierReference & " " & POReference & " committed ", "No", "PurchaseCredits", "SUCCESS", POReference, "")
                                    Catch oExSC As SageAccountingException
                                        WriteLog("Purchase Credit " & SupplierReference & " " & POReference & " commit failed " & oExSC.Message, "Yes", "PurchaseCredits", "ERROR", POReference, "")
                                        txtMessage.Text = "Purchase Credit " & SupplierReference & " " & POReference & " commit failed"
                                        ErrorTotal = ErrorTotal + 1
                                    Catch ex As Exception
                                        WriteLog("Purchase Credit " & SupplierReference & " " & POReference & " commit failed" & ex.Message, "Yes", "PurchaseCredits", "ERROR", POReference, "")
                                        txtMessage.Text = "Purchase Credit " & SupplierReference & " " & POReference & " commit failed"
                                        ErrorTotal = ErrorTotal + 1
                                    End Try
                                End If
                            End If
                            '        ' Increment counters
                            ProgressTotal = ProgressTotal + 1
                            If ProgressTotal = 10 Then
                                txtMessage.Text = "Uploaded " & TotalRecords.ToString & " Purchase Credits To Sage"
                                System.Windows.Forms.Application.DoEvents()
                                ProgressTotal = 0
                            End If
                        Else
                            ' Logs only when TotalRecords equals LoadLimit exactly, so the message
                            ' appears once.
                            If TotalRecords = LoadLimit Then
                                WriteLog("You have reached the record load limit for this license code", "Yes", "PurchaseCredits", "INFO", "", "")
                            End If
                        End If
                        TotalRecords = TotalRecords + 1
                    End If
                Loop
            End If
            ' Reached only when the loop finishes. An exception jumps past these lines straight to
            ' the outer catches.
            PCHeaderReader.Close()
            PCHeaderReader = Nothing
            PCHeader.Dispose()
            ' Here ErrorTotal holds commit failures only. Validation failures are logged but not
            ' counted.
            If ErrorTotal > 0 Then
                WriteLog("Finished loading Purchase Credits To Sage with " & ErrorTotal.ToString & " errors.", "Yes", "PurchaseCredits", "ERROR", "", "")
                txtMessage.Text = "Finished loading Purchase Credits To Sage with " & ErrorTotal.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Purchase Credits To Sage", "No", "PurchaseCredits", "INFO", "", "")
                txtMessage.Text = "Finished loading Purchase Credits To Sage"
            End If
        Catch oEx As Sage.Accounting.Exceptions.SageAccountingException
            WriteLog("Finished loading Purchase Credits To Sage with errors" & oEx.Message, "Yes", "PurchaseCredits", "ERROR", "", "")
            txtMessage.Text = "Finished loading Purchase Credits To Sage with errors "
        Catch ex As Exception
            WriteLog("Finished loading Purchase Credits To Sage with errors, .Net Error: " & ex.Message, "Yes", "PurchaseCredits", "ERROR", "", "")
            txtMessage.Text = "Finished loading Purchase Credits To Sage with errors "
        End Try
        ' Two collect-and-wait passes: the second reclaims objects that became collectable only
        ' after their finalizers ran in the first.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Reads BOM header rows and builds one Sage BOM record per header from its detail rows. A BOM
    ''' is saved only when its header and all detail rows passed. Unlike the credit upload, every
    ''' header row counts toward TotalRecords, whether valid or not.
    ''' </summary>
    Private Sub UploadBOMsToSage()
        Dim BOMReference As String
        Dim BOMDescription As String
        Dim BOMCompCode As String
        Dim BOMCompQty As Decimal
        Dim BOMOperationCode As String
        Dim ValidBOM As Boolean
        Dim DetailData As Boolean
        Dim ErrorTotal As Integer
        Dim ProgressTotal As Integer
        Dim TotalRecords As Integer
        Try
            WriteLog("Starting BOM Upload", "No", "BOMs", "INFO", "", "")
            ErrorTotal = 0
            ProgressTotal = 0
            TotalRecords = 0
            Dim BOMHeader As OleDbCommand = ExcelBOMHeaderConnection()
            Dim BOMHeaderReader As OleDbDataReader = BOMHeader.ExecuteReader()
            If BOMHeaderReader.HasRows Then
                Do While BOMHeaderReader.Read()
                    ' Both flags are reset per header, so a rejected BOM does not affect the next.
                    ValidBOM = True
                    DetailData = False
                    ' The limit is checked before validation, so invalid header rows also use up
                    ' the limit.
                    If TotalRecords < LoadLimit Then
                        'Begin Header validation 
                        Try
                            ' `Or` evaluates both sides, so the comparison with "" runs even for a
                            ' null Reference. If this test throws, the catch repeats only the
                            ' DBNull check.
                            If BOMHeaderReader("Reference") Is DBNull.Value Or BOMHeaderReader("Reference") = "" Then
                                WriteLog("Error loading BOMs To Sage - missing Reference", "Yes", "BOMs", "ERROR", "", "")
                                txtMessage.Text = "Error loading BOMs To Sage - missing Reference"
                                ValidBOM = False
                                BOMReference = ""
                            Else
                                BOMReference = Trim(BOMHeaderReader("Reference"))
                            End If
                        Catch ex As Exception
                            Try
                                If BOMHeaderReader("Reference") Is DBNull.Value Then
                                    WriteLog("Error loading BOMs To Sage - missing Reference", "Yes", "BOMs", "ERROR", "", "")
                                    txtMessage.Text = "Error loading BOMs To Sage - missing Reference"
                                    ValidBOM = False
                                    BOMReference = ""
                                Else
                                    BOMReference = Trim(BOMHeaderReader("Reference"))
                                End If
                            Catch ex2 As Exception
                                WriteLog("Error getting Reference from Excel... Ignored", "Yes", "BOMs", "ERROR", "", "")
                                ValidBOM = False
                                BOMReference = ""
                            End Try
                        End Try
                        ' `OrElse` skips the comparison when Description is null.
                        If BOMHeaderReader("Description") Is DBNull.Value OrElse BOMHeaderReader("Description") = "" Then
                            WriteLog("Error loading BOMs To Sage - missing Description", "Yes", "BOMs", "ERROR", "", "")
                            txtMessage.Text = "Error loading BOMs To Sage - missing Description"
                            ValidBOM = False
                            BOMDescription = ""
                        Else
                            BOMDescription = Trim(BOMHeaderReader("Description"))
                        End If
                        'End Header validation 
                        If ValidBOM = True Then
                            ' Assign Values
                            Dim newBOM As Sage.Manufacturing.BusinessObjects.BillOfMaterials.BomRecord = Sage.Manufacturing.BusinessObjects.BillOfMaterials.Factories.BomRecordFactory.Factory.CreateNew(BOMReference, True, True)
                            newBOM.Reference = BOMReference
                            newBOM.Description = BOMDescription
                            Dim BOMDetail As OleDbCommand = ExcelBOMDetailConnection(BOMReference)
                            Dim BOMDetailReader As OleDbDataReader
                            Try
                                BOMDetailReader = BOMDetail.ExecuteReader
                                DetailData = True
                            Catch ex As Exception
                                DetailData = False
                                WriteLog("BOM " & BOMReference & " Error getting data from Excel - check formating ", "Yes", "BOMs", "ERROR", BOMReference, "")
                                txtMessage.Text = "BOM " & BOMReference & " Error getting data from Excel - check formating"
                            End Try
                            If DetailData = True Then
                                ' Starts True here. A failed detail row clears it for the rest of
                                ' this BOM, so later rows add no lines and the BOM is not saved.
                                ValidBOM = True
                                Do While BOMDetailReader.Read()
                                    ' A missing CompCode does not stop the row. Qty and Operation
                                    ' are still checked, so all of the row's problems get logged.
                                    If BOMDetailReader("CompCode") Is DBNull.Value OrElse BOMDetailReader("CompCode") = "" Then
                                        WriteLog("Error loading BOMs To Sage - missing CompCode", "Yes", "BOMs", "ERROR", BOMReference, "")
                                        txtMessage.Text = "Error loading BOMs To Sage - missing CompCode"
                                        ValidBOM = False
                                        BOMCompCode = ""
                                    Else
                                        BOMCompCode = Trim(BOMDetailReader("CompCode"))
                                    End If
                                    ' When Qty is null, BOMCompQty keeps the previous row's value,
                                    ' but ValidBOM is False so no line uses it.
                                    If BOMDetailReader("Qty") Is DBNull.Value Then
                                        WriteLog("Error loading BOMs To Sage - missing CompCode Qty", "Yes", "BOMs", "ERROR", BOMReference, "")
                                        txtMessage.Text = "Error loading BOMs To Sage - missing CompCode Qty"
                                        ValidBOM = False
                                    Else
                                        Try
                                            ' Trim returns a string, and the assignment converts
                                            ' it to Decimal. Text that is not a number throws, and
                                            ' the catch rejects the BOM.
                                            BOMCompQty = Trim(BOMDetailReader("Qty"))
                                        Catch ex As Exception
                                            WriteLog("Error loading BOMs To Sage - bad CompCode Qty", "Yes", "BOMs", "ERROR", BOMReference, "")
                                            txtMessage.Text = "Error loading BOMs To Sage - bad CompCode Qty"
                                            ValidBOM = False
                                        End Try

                                    End If
                                    ' Operation is optional. An empty value means no operation
                                    ' line is added for this row.
                                    If BOMDetailReader("Operation") Is DBNull.Value Then
                                        BOMOperationCode = ""
                                    Else
                                        BOMOperationCode = Trim(BOMDetailReader("Operation"))
                                    End If
                                    If ValidBOM = True Then
                                        'Create components record
                                        Dim BOMComponentLine As BillOfMaterials.BomComponentLine = BillOfMaterials.Factories.BomComponentLineFactory.Factory.CreateNew()
                                        Try
                                            BOMComponentLine.LineType = Sage.Manufacturing.BusinessObjects.BomComponentLineType.Component
                                            ' Any failure fetching the stock item or reading its
                                            ' Description lands in the catch, which rejects the
                                            ' whole BOM and counts one error.
                                            BOMComponentLine.StockItem = Sage.Manufacturing.BusinessObjects.Stock.Factories.MseStockItemFactory.Factory.Fetch(BOMCompCode)
                                            BOMComponentLine.Quantity = BOMCompQty
                                            BOMComponentLine.Description = BOMComponentLine.StockItem.Description
                                            newBOM.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection.Add(BOMComponentLine)
                                        Catch ex As Exception
                                            WriteLog("Stock Item " & BOMCompCode & " for BOM record " & BOMReference & " is not a valid Component Code. Ignored.", "Yes", "BOMs", "ERROR", BOMReference, "")
                                            ValidBOM = False
                                            ErrorTotal = ErrorTotal + 1
                                        End Try

                                        'Create Operation record (if any)
                                        If BOMOperationCode <> "" Then
                                            ' Operation failures are only logged. They neither
                                            ' clear ValidBOM nor add to ErrorTotal.
                                            Try
                                                Dim MSEOp As Sage.Manufacturing.BusinessObjects.Operations.Operation = Sage.Manufacturing.BusinessObjects.Operations.Factories.OperationFactory.Factory.Fetch(BOMOperationCode)
                                                Dim BOMOp As BillOfMaterials.BomOperation = BillOfMaterials.Factories.BomOperationFactory.Factory.CreateNew()
                                                ' The BOM operation copies its settings from the
                                                ' operation register entry fetched by code.
                                                BOMOp.PopulateFromOperationsRegister(MSEOp)

                                                'Create BOM Operation record
                                                Dim BOMOperationLine As BillOfMaterials.BomOperationLine = BillOfMaterials.Factories.BomOperationLineFactory.Factory.CreateNew()
                                                BOMOperationLine.BomOperationObject = BOMOp
                                                BOMOperationLine.LineType = Sage.Manufacturing.BusinessObjects.BomOperationLineType.Operation
                                                ' The register operation's database key links the
                                                ' operation line back to that register entry.
                                                BOMOperationLine.OPOperationID = MSEOp.PrimaryKey.GetDbKey()
                                                newBOM.BuildPackageSelector.DefaultBuildPackage.BomOperationLineCollection.Add(BOMOperationLine)
                                            Catch ex As Exception
                                                WriteLog("Operation " & BOMOperationCode & " for BOM record " & BOMReference & " does not exist in Sage. Ignored.", "Yes", "BOMs", "ERROR", BOMReference, "")
                                            End Try
                                        End If
                                    End If
                                Loop
                                BOMDetailReader.Close()
                                If ValidBOM = True Then
                                    Try
                                        ' Components are sequenced before Update, so the line
                                        ' order is stored with the record.
                                        newBOM.BuildPackageSelector.DefaultBuildPackage.BomComponentLineCollection.SequenceBomComponents()
                                        newBOM.Update()
                                        Try
                                            ' Activation failures are ignored. The BOM stays
                                            ' saved, and the history entry is still written.
                                            newBOM.VersionCoordinator.Activate()
                                        Catch ex As Exception
                                        End Try
                                        newBOM.HistoryCoordinator.LogHistoryEntry(Sage.Manufacturing.BusinessObjects.BomHistoryType.Amendment, "New BOM record activated.", "No comment.")
                                        WriteLog("BOM Record " & BOMReference & "  Uploaded", "No", "BOMs", "ERROR", BOMReference, "")
                                    Catch oEXL As Sage.Accounting.Exceptions.SageAccountingException
                                        WriteLog("Error adding BOM :" & oEXL.Message, "Yes", "BOMs", "ERROR", BOMReference, "")
                                        txtMessage.Text = "BOM Upload Finished with errors"
                                        ErrorTotal = ErrorTotal + 1
                                    Catch ex As Exception
                                        WriteLog("Error adding BOM :" & ex.Message, "Yes", "BOMs", "ERROR", BOMReference, "")
                                        ErrorTotal = ErrorTotal + 1
                                    End Try
                                End If
                            End If
                            ' Runs for every valid header, whether or not the detail reader
                            ' opened.
                            BOMDetail.Dispose()
                        End If
                        ' Counts each header within the limit, valid or not, and refreshes the
                        ' form every tenth.
                        ProgressTotal = ProgressTotal + 1
                        If ProgressTotal = 10 Then
                            txtMessage.Text = "Uploaded " & TotalRecords.ToString & " BOMs To Sage"
                            System.Windows.Forms.Application.DoEvents()
                            ProgressTotal = 0
                        End If
                    Else
                        ' Logs only when TotalRecords equals LoadLimit exactly, so the message
                        ' appears once.
                        If TotalRecords = LoadLimit Then
                            WriteLog("You have reached the record load limit for this license code", "Yes", "BOMs", "INFO", "", "")
                        End If
                    End If
                    ' Incremented for every header row, including rejected ones and those beyond
                    ' the limit.
                    TotalRecords = TotalRecords + 1
                Loop
            End If
            BOMHeaderReader.Close()
            BOMHeader.Dispose()
            ' ErrorTotal holds component and save failures. Header and detail validation failures
            ' are logged but not counted.
            If ErrorTotal > 0 Then
                WriteLog("Finished loading BOMs To Sage with " & ErrorTotal.ToString & " errors.", "Yes", "BOMs", "ERROR", "", "")
                txtMessage.Text = "Finished loading BOMs To Sage with " & ErrorTotal.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading BOMs To Sage", "No", "BOMs", "INFO", "", "")
                txtMessage.Text = "Finished loading BOMs To Sage"
            End If
        Catch oEx As Sage.Accounting.Exceptions.SageAccountingException
            WriteLog("Finished loading BOMs To Sage with errors" & oEx.Message, "Yes", "BOMs", "ERROR", "", "")
            txtMessage.Text = "Finished loading BOMs To Sage with errors "
        Catch ex As Exception
            WriteLog("Finished loading BOMs To Sage with errors, .Net Error: " & ex.Message, "Yes", "BOMs", "ERROR", "", "")
            txtMessage.Text = "Finished loading BOMs To Sage with errors "
        End Try
        ' Same two-pass collection as in the credit upload, run whether the upload finished or
        ' failed.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Class
