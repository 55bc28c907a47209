' Loads sales invoices from Excel into Sage, building one pending sales invoice batch for each
' Excel header row. UploadSOInvoicesToSage reads header rows through ExcelSIHeaderConnection. For
' each header it queries detail, tax-code and nominal rows keyed by invoice reference and account
' reference, and keeps only those rows whose Date equals the header's Date. Each matching detail
' row becomes one batch item, and its tax and nominal analysis lines are filled from the other two
' queries. The batch is then committed unless a detail row lacked a required value. Progress and
' errors go to WriteLog and txtMessage, and LoadLimit caps how many valid headers are attempted.
Partial Public Class Form1

    Inherits System.Windows.Forms.Form
    Private Const SalesInvoices As Integer = 1
#Region "Upload SO Invoices To Sage"


    ''' <summary>
    ''' Runs on the UI thread and calls Application.DoEvents between headers so the form stays
    ''' responsive. The ValidDetails, ValidBatch and ValidTrans flags gate each stage for the
    ''' current header. ErrorCount counts only failed commits. Missing detail fields and rejected
    ''' analysis lines are logged but never raise ErrorCount, so the closing message can report no
    ''' errors even when lines were dropped.
    ''' </summary>
    Sub UploadSOInvoicesToSage()
        Dim SInvRef, ExtRef, CustomerAcc, TaxCodeDetails, NomCode, CC, Dept As String
        Dim Lines As Integer
        Dim NetTotal, VATTotal, AllTotal, NomValue As Double
        Dim ValidDetails As Boolean = False
        Dim ValidBatch As Boolean = False
        Dim ValidTrans As Boolean = False
        Dim SInvBatch As Sage.Accounting.SalesLedger.PendingSalesUnspecifiedBatchEntry = Nothing
        Dim newInvoice As Sage.Accounting.SalesLedger.SalesInvoiceInstrument = Nothing
        Dim GetSInvHeader As System.Data.OleDb.OleDbCommand
        Dim GetSInvHeaderReader As System.Data.OleDb.OleDbDataReader
        Dim GetSInvTaxCodes As System.Data.OleDb.OleDbCommand
        Dim GetSInvTaxCodesReader As System.Data.OleDb.OleDbDataReader
        Dim pendingInvoiceEntry As Sage.Accounting.SalesLedger.PendingSalesInvoiceBatchEntry
        Dim pendingInvoiceItem As Sage.Accounting.SalesLedger.PendingSalesInvoiceBatchItem
        Dim GetSInvDetails As System.Data.OleDb.OleDbCommand
        Dim GetSInvDetailsReader As System.Data.OleDb.OleDbDataReader = Nothing
        Dim count, LoadCount As Integer
        Dim ErrorCount As Integer
        Dim nLine As Integer
        Dim TaxCodeRef As Sage.Accounting.TaxModule.TaxCode
        Dim NomAnalysisFilter As Sage.Accounting.NominalLedger.NominalCodes
        Dim objTaxAnalysis As Sage.Accounting.TradeLedger.TaxAnalysisItem

        Try
            WriteLog("Starting Loading Sales Invoices To Sage", "No", "SalesInvoices", "INFO", "", "")
            SInvBatch = Nothing
            newInvoice = Nothing
            ErrorCount = 0
            count = 0
            LoadCount = 0
            nLine = 1
            'get the SOrder headder 
            ' Create the batch header 
            GetSInvHeader = ExcelSIHeaderConnection()
            ' When the header sheet has no rows, the loop is skipped entirely and the run ends
            ' with the plain "Finished loading" message.
            GetSInvHeaderReader = GetSInvHeader.ExecuteReader


            If GetSInvHeaderReader.HasRows Then

                While GetSInvHeaderReader.Read 'read the data from Excel file header info

                    'Validate the SOrder transaction header data before adding to the Batch
                    ValidDetails = True
                    ' Where any data not found continue to next Customer transaction and log error 

                    If GetSInvHeaderReader.Item("InvRef") Is DBNull.Value Or GetSInvHeaderReader.Item("InvRef").ToString = "" Then
                        ValidDetails = False
                    End If

                    If GetSInvHeaderReader.Item("AccountRef") Is DBNull.Value Then
                        ValidDetails = False
                    End If

                    If GetSInvHeaderReader.Item("Date") Is DBNull.Value Then
                        ValidDetails = False
                    End If

                    If ValidDetails Then
                        'numeric invoice numbers were converted to numeric in Excel file early build - INV-number worked in early build(invoice numberless the INV- removed
                        SInvRef = Microsoft.VisualBasic.Strings.Left(Convert.ToString(GetSInvHeaderReader.Item("InvRef")), 30) 'left 30 chars to fit Sage 
                        CustomerAcc = GetSInvHeaderReader.Item("AccountRef")

                        ' Check load limit on demo version
                        If LoadCount < LoadLimit Then
                            ' Each header gets a batch of its own, so a failed commit affects only
                            ' this invoice.
                            SInvBatch = Sage.Accounting.SalesLedger.PendingSalesUnspecifiedBatchEntriesFactory.Factory.FetchAllBatches.AddNew 'create a new instance of Sales orders batch object
                            SInvBatch.BatchTitle = "Invoice Batch " & SInvRef
                            SInvBatch.BatchType = Sage.Accounting.TradingAccountEntryTypeEnum.FinancialSalesInvoice
                            SInvBatch.ExpectedBatchItemCount = 1 'at this stage only adding 1 SOrder per batch 
                            Lines = CInt(GetSInvHeaderReader.Item("Lines"))
                            NetTotal = CDbl(GetSInvHeaderReader.Item("NETTot"))
                            VATTotal = CDbl(GetSInvHeaderReader.Item("VATTot"))
                            ' Example: NETTot 100 and VATTot 20 give an expected batch total of
                            ' 120.
                            AllTotal = NetTotal + VATTotal ' the total of all details in the detail table
                            SInvBatch.ExpectedBatchTotal = CDec(AllTotal)
                            SInvBatch.CreationDate = Date.Today
                            SInvBatch.BatchUserName = Sage.Accounting.Application.ActiveUserName
                            SInvBatch.UserNumber = Sage.Accounting.Application.ActiveUserNumber

                            SInvBatch.Update()
                            ' CType throws if the specified entry is not a
                            ' PendingSalesInvoiceBatchEntry. That exception would be caught only
                            ' by the outer handler, which stops the run.
                            pendingInvoiceEntry = CType(SInvBatch.SpecifiedEntry, Sage.Accounting.SalesLedger.PendingSalesInvoiceBatchEntry)

                            ' Now create the batch details - the transaction details 
                            ' if we have success on header create the details
                            GetSInvDetails = ExcelSIDetailConnection(SInvRef, CustomerAcc)
                            'Try Catch - the numeric digits can cause errors in Excel import where foramt set to text
                            Try

                                ' If the detail query fails, only this header is abandoned. Its
                                ' batch has already been saved by the Update above but is never
                                ' committed, and the loop moves on to the next header.
                                GetSInvDetailsReader = GetSInvDetails.ExecuteReader
                                ValidBatch = True
                            Catch ex As Exception

                                ValidBatch = False
                                WriteLog("Sales Batch Invoice " & SInvRef & " Error getting data from Excel - numeric format ", "Yes", "SalesInvoices", "ERROR", SInvRef, "")
                                txtMessage.Text = "Sales Batch Invoice " & SInvRef & " Error getting data from Excel - numeric format"
                            End Try

                            If ValidBatch Then
                                ' ValidTrans is set once per header and never reset inside the
                                ' loop. A missing field on one matching row therefore blocks that
                                ' row, every later row and the commit. If no detail row matches,
                                ' ValidTrans stays True and the commit is still attempted.
                                ValidTrans = True
                                ' Every matching row creates a separate batch item, even though
                                ' ExpectedBatchItemCount is set to 1. Because the tax and nominal
                                ' queries use only the invoice and account references, each item
                                ' receives the same full set of tax and nominal lines.
                                While GetSInvDetailsReader.Read 'read the data from Excel file details- now should be only 1 row as 1 invoice to 1 excel SINV / multiple rows for 1 SINV is supported
                                    ' The detail, tax and nominal queries match InvRef and AccountRef
                                    ' only: rows of another Date belong to that date's own header.
                                    If Not GetSInvDetailsReader.Item("Date").Equals(GetSInvHeaderReader.Item("Date")) Then Continue While

                                    ' trim the line ref to fit the details table for line ref, line ref can be numeric now.
                                    If Microsoft.VisualBasic.Strings.Left(Convert.ToString(GetSInvDetailsReader.Item("ExtRef")), 30) Is DBNull.Value Then
                                        ExtRef = ""
                                    Else
                                        ' The second reference keeps at most the first 30
                                        ' characters of ExtRef.
                                        ExtRef = Microsoft.VisualBasic.Strings.Left(Convert.ToString(GetSInvDetailsReader.Item("ExtRef")), 30)
                                    End If

                                    If GetSInvDetailsReader.Item("VATAmount") Is DBNull.Value Then
                                        WriteLog("Error loading Sales Batch Invoices To Sage - missing VATAmount", "Yes", "SalesInvoices", "ERROR", SInvRef, "")
                                        txtMessage.Text = "Error loading Sales Batch Invoices To Sage - missing VATAmount"
                                        ValidTrans = False
                                    End If
                                    If GetSInvDetailsReader.Item("Value") Is DBNull.Value Then
                                        WriteLog("Error loading Sales Batch Invoices To Sage  - missing Value", "Yes", "SalesInvoices", "ERROR", SInvRef, "")
                                        txtMessage.Text = "Error loading Sales Batch Invoices To Sage - missing Value"
                                        ValidTrans = False

                                    End If
                                    If GetSInvDetailsReader.Item("TaxCode") Is DBNull.Value Then
                                        WriteLog("Error loading Sales Batch Invoices To Sage - missing TaxCode", "Yes", "SalesInvoices", "ERROR", SInvRef, "")
                                        txtMessage.Text = "Error loading Sales Batch Invoices To Sage - missing TaxCode"
                                        ValidTrans = False
                                    End If

                                    ' A row that failed any of the three checks is not added,
                                    ' though the loop still reads the remaining rows.
                                    If ValidTrans Then

                                        pendingInvoiceItem = CType(pendingInvoiceEntry.CreateBatchItem, Sage.Accounting.SalesLedger.PendingSalesInvoiceBatchItem)

                                        newInvoice = pendingInvoiceItem.Instrument
                                        newInvoice.SuppressExceedsCreditLimitException = True
                                        newInvoice.SuppressZeroGoodsTaxException = True

                                        ' The customer is fetched again for every detail row,
                                        ' always by the header's AccountRef.
                                        Dim cust As Sage.Accounting.SalesLedger.Customer = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch(CustomerAcc)
                                        newInvoice.Customer = cust

                                        newInvoice.InstrumentNo = SInvRef
                                        newInvoice.SecondReferenceNo = ExtRef


                                        ' The invoice date always comes from the header, which the
                                        ' date filter above has already matched to this row.
                                        ' DueDate is set only when the header supplies one.
                                        newInvoice.InstrumentDate = CDate(GetSInvHeaderReader.Item("Date"))
                                        If Not GetSInvHeaderReader.Item("DueDate") Is DBNull.Value Then
                                            newInvoice.DueDate = CDate(GetSInvHeaderReader.Item("DueDate"))
                                        End If


                                        ' Value and VATAmount pass through Double before becoming
                                        ' Decimal, so they must parse as numbers. A non-numeric
                                        ' value throws outside any inner Try and ends the run.
                                        newInvoice.NetValue = CDec(CDbl(GetSInvDetailsReader.Item("Value"))) 'VatRate not stored in Excel file
                                        newInvoice.TaxValue = CDec(CDbl(GetSInvDetailsReader.Item("VATAmount")))

                                        'Load the tax analysis details records

                                        GetSInvTaxCodes = ExcelSITaxCodeConnection(SInvRef, CustomerAcc)
                                        GetSInvTaxCodesReader = GetSInvTaxCodes.ExecuteReader

                                        Dim l As Integer = 1
                                        ' The counter l advances only for rows that pass the date
                                        ' filter, because Continue While skips the increment. The
                                        ' first matching row therefore always reuses the existing
                                        ' first analysis item, even after skipped rows.
                                        While GetSInvTaxCodesReader.Read
                                            If Not GetSInvTaxCodesReader.Item("Date").Equals(GetSInvHeaderReader.Item("Date")) Then Continue While
                                            ' The tax code is trimmed and converted with CInt
                                            ' before the inner Try. A non-numeric TaxCode
                                            ' therefore ends the whole run through the outer
                                            ' handler instead of being logged for this row alone.
                                            TaxCodeRef = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(GetSInvTaxCodesReader.Item("TaxCode"))))

                                            If l = 1 Then
                                                Try
                                                    ' On the first row an unknown code leaves the
                                                    ' existing first analysis item unchanged. Later rows
                                                    ' assign whatever the lookup returned.
                                                    If Not TaxCodeRef Is Nothing Then
                                                        objTaxAnalysis = newInvoice.TaxAnalysisItems.First
                                                        TaxCodeDetails = "SI / " & cust.Reference & " " & Trim(GetSInvTaxCodesReader.Item("TaxCode"))
                                                        objTaxAnalysis.TaxCode = TaxCodeRef
                                                        objTaxAnalysis.Goods = CDec(CDbl(GetSInvTaxCodesReader("Value")))
                                                        objTaxAnalysis.TaxAmount = CDec(CDbl(GetSInvTaxCodesReader("VATAmount")))
                                                    End If

                                                Catch ex As Exception
                                                    ' Tax-line failures are logged at INFO level and the
                                                    ' loop continues with the next tax row. The invoice
                                                    ' is still saved without that line.
                                                    WriteLog("Problem adding Batch " & TaxCodeDetails & " TaxCode details incorrect - " & CStr(GetSInvTaxCodesReader.Item("TaxCode")), "Yes", "SalesInvoices", "INFO", SInvRef, "")
                                                End Try
                                            Else

                                                Try
                                                    ' Every tax row after the first adds a new analysis
                                                    ' item, so three matching rows give three tax lines.
                                                    objTaxAnalysis = newInvoice.TaxAnalysisItems.AddNew
                                                    TaxCodeDetails = "SI / " & cust.Reference & " " & Trim(GetSInvTaxCodesReader.Item("TaxCode"))
                                                    objTaxAnalysis.TaxCode = TaxCodeRef
                                                    objTaxAnalysis.Goods = CDec(CDbl(GetSInvTaxCodesReader("Value")))
                                                    objTaxAnalysis.TaxAmount = CDec(CDbl(GetSInvTaxCodesReader("VATAmount")))

                                                Catch ex As Exception
                                                    WriteLog("Problem adding Batch " & TaxCodeDetails & " TaxCode details incorrect - " & CStr(GetSInvTaxCodesReader.Item("TaxCode")), "Yes", "SalesInvoices", "INFO", SInvRef, "")
                                                End Try

                                            End If
                                            l += 1

                                        End While
                                        GetSInvTaxCodes.Dispose()
                                        GetSInvTaxCodesReader.Close()

                                        Dim GetSInvNomCodes As System.Data.OleDb.OleDbCommand = ExcelSINominalConnection(SInvRef, CustomerAcc)
                                        Dim GetSInvNomCodesReader As System.Data.OleDb.OleDbDataReader = GetSInvNomCodes.ExecuteReader

                                        ' nLine restarts at 1 for each detail item. The first
                                        ' matching nominal row then fills the invoice's existing
                                        ' first nominal line, and later rows add new lines.
                                        nLine = 1
                                        While GetSInvNomCodesReader.Read
                                            If Not GetSInvNomCodesReader.Item("Date").Equals(GetSInvHeaderReader.Item("Date")) Then Continue While
                                            ' create the sales order nom codes

                                            If GetSInvNomCodesReader.Item("NomCode") Is DBNull.Value Then

                                                NomCode = ""
                                            Else
                                                ' Each nominal code, cost centre and department
                                                ' keeps at most its first 8 characters after
                                                ' trimming. A blank cell becomes an empty filter
                                                ' value.
                                                NomCode = Trim(Microsoft.VisualBasic.Strings.Left(GetSInvNomCodesReader.Item("NomCode"), 8)) 'Check Left 8 chars to fit Sage
                                            End If
                                            If GetSInvNomCodesReader.Item("CC") Is DBNull.Value Then
                                                CC = ""
                                            Else
                                                CC = Trim(Microsoft.VisualBasic.Strings.Left(GetSInvNomCodesReader.Item("CC"), 8))
                                            End If
                                            If GetSInvNomCodesReader.Item("Dept") Is DBNull.Value Then
                                                Dept = ""
                                            Else
                                                Dept = Trim(Microsoft.VisualBasic.Strings.Left(GetSInvNomCodesReader.Item("Dept"), 8))
                                            End If

                                            'Add a nominal

                                            NomAnalysisFilter = Sage.Accounting.NominalLedger.NominalCodesFactory.Factory.CreateNew
                                            ' The three filters must all match, so the same
                                            ' nominal reference under a different cost centre or
                                            ' department is treated as a different code.
                                            NomAnalysisFilter.Query.Filters.Add(New Sage.ObjectStore.Filter("Reference", NomCode))
                                            NomAnalysisFilter.Query.Filters.Add(New Sage.ObjectStore.Filter("CostCentreCode", CC))
                                            NomAnalysisFilter.Query.Filters.Add(New Sage.ObjectStore.Filter("DepartmentCode", Dept))

                                            If nLine = 1 Then
                                                Try
                                                    ' Any failure on this row is caught and logged with
                                                    ' the Code:CC:Dept triple, and the existing first
                                                    ' line keeps its earlier values. That covers no
                                                    ' matching nominal code, a non-numeric Value and a
                                                    ' blank Details.
                                                    Dim FirstNomAnalysis As Sage.Accounting.TradeLedger.NominalAnalysisItem = newInvoice.NominalAnalysisItems(0)

                                                    FirstNomAnalysis.NominalSpecification = NomAnalysisFilter.First.NominalSpecification
                                                    TaxCodeDetails = "SI / " & cust.Reference & " " & Trim(GetSInvNomCodesReader.Item("Details"))
                                                    ' Example: customer reference ABC01 with Details
                                                    ' "Consulting" gives the narrative "SI / ABC01
                                                    ' Consulting", cut to 60 characters.
                                                    FirstNomAnalysis.Narrative = Microsoft.VisualBasic.Strings.Left(TaxCodeDetails, 60)
                                                    NomValue = CDbl(GetSInvNomCodesReader.Item("Value"))

                                                    FirstNomAnalysis.Amount = CDec(NomValue)
                                                    Debug.Print(TaxCodeDetails)
                                                    WriteLog("Batch added " & TaxCodeDetails, "No", "SalesInvoices", "INFO", SInvRef, "")
                                                Catch ex As Exception
                                                    WriteLog("Problem adding Batch " & TaxCodeDetails & " Nominal details incorrect - " & NomCode & ":" & CC & ":" & Dept, "Yes", "SalesInvoices", "ERROR", SInvRef, "")
                                                End Try
                                            Else

                                                Try
                                                    Dim NextNomAnalysis As Sage.Accounting.TradeLedger.NominalAnalysisItem
                                                    ' A new line is added before its lookup succeeds. If
                                                    ' the code lookup then fails, the added line stays
                                                    ' on the invoice with whatever values were set
                                                    ' before the failure.
                                                    NextNomAnalysis = newInvoice.NominalAnalysisItems.AddNew
                                                    NextNomAnalysis.NominalSpecification = NomAnalysisFilter.First.NominalSpecification
                                                    TaxCodeDetails = "SI / " & cust.Reference & " " & Trim(GetSInvNomCodesReader.Item("Details"))
                                                    NextNomAnalysis.Narrative = Microsoft.VisualBasic.Strings.Left(TaxCodeDetails, 60)
                                                    NomValue = CDbl(GetSInvNomCodesReader.Item("Value"))
                                                    NextNomAnalysis.Amount = CDec(NomValue)
                                                    WriteLog("Batch added " & TaxCodeDetails, "No", "SalesInvoices", "INFO", SInvRef, "")

                                                Catch ex As Exception
                                                    WriteLog("Problem adding Batch " & TaxCodeDetails & " Nominal details incorrect - " & NomCode & ":" & CC & ":" & Dept, "Yes", "SalesInvoices", "ERROR", SInvRef, "")
                                                End Try

                                            End If
                                            nLine += 1

                                        End While

                                        GetSInvNomCodes.Dispose()
                                        GetSInvNomCodesReader.Close()
                                        ' The item is saved, then attached to the entry's
                                        ' SalesBatchItems, and the item, entry and batch are
                                        ' updated in that order. This persists the item before
                                        ' anything is committed.
                                        pendingInvoiceItem.SaveItem()

                                        pendingInvoiceEntry.SalesBatchItems.Add(pendingInvoiceItem)

                                        pendingInvoiceItem.Update()
                                        pendingInvoiceEntry.Update()
                                        SInvBatch.Update()
                                    End If
                                End While
                                GetSInvDetails.Dispose()
                                GetSInvDetailsReader.Close()

                                ' ValidTrans reflects every matching detail row of this header, so
                                ' a single bad row prevents the commit for the whole batch.
                                If ValidTrans Then
                                    WriteLog("Post invoice transaction started", "No", "SalesInvoices", "INFO", SInvRef, "")

                                    Try

                                        'Paste or Save the order batch
                                        SInvBatch.Commit()

                                        WriteLog("Sales Invoice " & CustomerAcc & " " & SInvRef & " committed ", "No", "SalesInvoices", "SUCCESS", SInvRef, "")
                                    Catch ex As Sage.Accounting.Exceptions.SageAccountingException

                                        WriteLog("Sales Invoice " & CustomerAcc & " " & SInvRef & " commit failed " & ex.Message, "Yes", "SalesInvoices", "ERROR", SInvRef, "")
                                        txtMessage.Text = "Sales Invoice " & CustomerAcc & " " & SInvRef & " commit failed"
                                        ErrorCount += 1

                                    Catch ex As Exception

                                        WriteLog("Sales Invoice " & CustomerAcc & " " & SInvRef & " commit failed" & ex.Message, "Yes", "SalesInvoices", "ERROR", SInvRef, "")
                                        txtMessage.Text = "Sales Invoice " & CustomerAcc & " " & SInvRef & " commit failed"
                                        ErrorCount += 1

                                    End Try
                                End If
                            End If

                            ' Example: on the tenth loaded header, LoadCount has not yet been
                            ' incremented, so the message shows "Uploaded 9".
                            count += 1
                            If count = 10 Then
                                txtMessage.Text = "Uploaded " & LoadCount.ToString & " Sales Invoices To Sage"
                                Windows.Forms.Application.DoEvents()
                                count = 0
                            End If
                        Else
                            ' LoadCount still increases for headers over the limit, so it equals
                            ' LoadLimit only on the first of them. The limit message is therefore
                            ' logged once. With a limit of 5, headers counted 0 to 4 are loaded,
                            ' the sixth logs the message, and later ones are skipped silently.
                            If LoadCount = LoadLimit Then
                                WriteLog("You have reached the record load limit for this license code", "Yes", "", "", "", "")
                            End If
                        End If
                        LoadCount += 1
                    End If
                    ' Called once for every header row read, valid or not, so the form stays
                    ' responsive during long sheets.
                    Windows.Forms.Application.DoEvents()
                End While
            End If
            GetSInvHeaderReader.Close()
            GetSInvHeader.Dispose()
            ' The summary depends only on failed commits. Validation and analysis-line problems
            ' show up only in the log.
            If ErrorCount > 0 Then
                WriteLog("Finished loading Sales Invoices To Sage with " & ErrorCount.ToString & " errors.", "Yes", "", "", "", "")
                txtMessage.Text = "Finished loading Sales Invoices To Sage with " & ErrorCount.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Sales Invoices To Sage", "No", "", "", "", "")
                txtMessage.Text = "Finished loading Sales Invoices To Sage"
            End If

        Catch ex As Sage.Accounting.Exceptions.SageAccountingException

            WriteLog("Finished loading Sales Invoices To Sage with errors" & ex.Message, "Yes", "", "", "", "")
            txtMessage.Text = "Finished loading Sales Invoices To Sage with errors "
        Catch ex As Exception

            WriteLog("Finished loading Sales Invoices To Sage with errors, .Net Error: " & ex.Message, "Yes", "", "", "", "")
            txtMessage.Text = "Finished loading Sales Invoices To Sage with errors "

        End Try

        ' Runs after the Try whatever the outcome. The second collection frees objects whose
        ' finalizers completed during the first wait.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()


    End Sub
#End Region


End Class
