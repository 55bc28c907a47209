' Loads purchase invoices from spreadsheet queries into the Sage purchase ledger, one batch per
' invoice header. UploadPOInvoicesToSage walks the header rows from ExcelPIHeaderConnection. For
' each valid header under LoadLimit it creates a batch, reads that invoice's detail rows from
' ExcelPIDetailConnection and, for each detail row, its nominal rows from
' ExcelPINominalConnection, filling tax and nominal analysis on a batch item. Detail and nominal
' rows are keyed by invoice and supplier reference and filtered to the header's Date. A batch is
' committed only while PurchaseInvoiceOK stays True, and commit failures are counted for the
' closing WriteLog and txtMessage summary.
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports System.Data.OleDb


Imports Sage.Accounting.AccountsPayable
Imports Sage.Accounting.BankAccount
Imports Sage.Accounting.Common
Imports Sage.Accounting.DataHistory
Imports Sage.Accounting.Form
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.PurchaseLedger
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.SystemManager
Imports Sage.Accounting.TaxModule
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting
Imports Sage.Common.DataAccess
Imports Sage.ObjectStore
Imports InteractiveStudios.QlmLicenseLib


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    '===============================

    Sub UploadPOInvoicesToSage()

        ' Counts only commit failures and starts at zero; it picks between the two closing
        ' messages. Skipped headers, failed detail queries and rejected invoices never add to it.
        Dim ErrorLoadingPurchaseInvoiceBatch As Integer
        Dim PurchaseInvoiceOK As Boolean = False
        Dim DetailsQueryOK As Boolean = False
        Dim PurchaseInvoiceBatch As PendingPurchaseUnspecifiedBatchEntry
        Dim PurchaseInvoice As PurchaseInvoiceInstrument
        Dim PurchaseInvoiceBatchItem As PendingPurchaseInvoiceBatchItem
        Dim reader As OleDbDataReader
        Dim NominalCode, CC, Dept, desc, SupplierRef As String
        Dim ExtRef As String
        Dim VATValueTotal As Double
        Dim GrossTotal As Double
        Dim NominalValue As Double
        Dim NetoftermsValue As Double
        Dim lines As Integer
        Dim cmd2 As OleDbCommand
        Dim reader2 As OleDbDataReader
        Dim PInumber As String

        ' Everything up to the summary sits in one Try, so an exception not caught inside, such as
        ' a non-numeric TaxCode or a null nominal Value, ends the whole run and the remaining
        ' headers are not processed.
        Try
            WriteLog("Starting Loading Purchase Invoices To Sage", "No", "PurchaseInvoices", "INFO", "", "")

            'begin processing invoice information

            'create a new PI Batch
            PurchaseInvoiceBatch = Nothing
            PurchaseInvoice = Nothing
            Dim processedCount As Integer = 0
            Dim LoadCount As Integer = 0
            Dim linecount As Integer = 1
            Dim ExcelQueryOK As Boolean
            ' One header row stands for one invoice and supplies its reference, supplier, Date and
            ' the NETTot and VATTot totals.
            Dim cmd As OleDbCommand = ExcelPIHeaderConnection()
            reader = cmd.ExecuteReader()
            ExcelQueryOK = False
            If reader.HasRows Then
                While reader.Read
                    ExcelQueryOK = True
                    ' A header needs a non-empty InvRef, an AccountRef and a Date; otherwise it is
                    ' skipped with no log entry and does not count toward LoadLimit.
                    If reader("InvRef") Is DBNull.Value Or reader("InvRef").ToString = "" Then
                        ExcelQueryOK = False
                    End If
                    If reader("AccountRef") Is DBNull.Value Then
                        ExcelQueryOK = False
                    End If

                    If reader("Date") Is DBNull.Value Then
                        ExcelQueryOK = False
                    End If

                    If ExcelQueryOK Then

                        ' The reference is cut to 30 characters, and this cut value becomes the
                        ' invoice number and batch title, and is the key passed to both the detail
                        ' and nominal queries.
                        PInumber = Strings.Left(Convert.ToString(reader("InvRef")), 30)
                        SupplierRef = reader("AccountRef")

                        ' LoadCount counts valid headers seen, loaded or not. With LoadLimit 5,
                        ' headers at LoadCount 0 to 4 are loaded, the sixth (LoadCount 5) logs the
                        ' limit message, and later ones are skipped without a message.
                        If LoadCount < LoadLimit Then
                            ' A new batch for each header; Update is called on it before any
                            ' detail row is read, whether or not the invoice is later committed.
                            PurchaseInvoiceBatch = PurchaseModuleFactory.Factory.Fetch().Batches.AddNew
                            PurchaseInvoiceBatch.BatchTitle = "Invoice Batch " + PInumber + ""
                            PurchaseInvoiceBatch.BatchType = TradingAccountEntryTypeEnum.EnumTradingAccountEntryTypeInvoice
                            PurchaseInvoiceBatch.ExpectedBatchItemCount = 1
                            lines = reader("Lines")
                            NetoftermsValue = reader("NETTot")
                            VATValueTotal = reader("VATTot")
                            ' The expected total is header net plus VAT, e.g. NETTot 100 and
                            ' VATTot 20 give 120. It is not compared here with the detail lines.
                            GrossTotal = NetoftermsValue + VATValueTotal
                            PurchaseInvoiceBatch.ExpectedBatchTotal = GrossTotal
                            PurchaseInvoiceBatch.CreationDate = Date.Today()
                            PurchaseInvoiceBatch.BatchUserName = Sage.Accounting.Application.ActiveUserName
                            PurchaseInvoiceBatch.UserNumber = Sage.Accounting.Application.ActiveUserNumber
                            PurchaseInvoiceBatch.Update()

                            'get the batch details
                            Dim itemEntry As PendingPurchaseInvoiceBatchEntry = PurchaseInvoiceBatch.SpecifiedEntry
                            ExcelQueryOK = True
                            '=======================================================
                            cmd2 = ExcelPIDetailConnection(PInumber, SupplierRef)
                            ' A failing detail query, such as a column that cannot be read as a
                            ' number, is logged and the batch is not committed; the loop moves on
                            ' to the next header.
                            Try
                                reader2 = cmd2.ExecuteReader()
                                DetailsQueryOK = True
                            Catch ex As Exception
                                DetailsQueryOK = False
                                WriteLog("Purchase Batch Invoice " + PInumber + " Error getting data from Excel - numeric format ", "Yes", "PurchaseInvoices", "Error", PInumber, "")
                                txtMessage.Text = "Purchase Batch Invoice " + PInumber + " Error getting data from Excel - numeric format"
                            End Try
                            If DetailsQueryOK Then
                                ' This flag is True while every detail line so far has VATAmount,
                                ' Value and TaxCode, and known nominal codes. It is never reset
                                ' inside the loop, so one bad line skips every later line and the
                                ' commit below.
                                PurchaseInvoiceOK = True
                                ' Each detail row of the header's date becomes its own batch item,
                                ' although ExpectedBatchItemCount is 1.
                                While reader2.Read 'this will loop thrugh the lines
                                    ' The detail and nominal queries match InvRef and AccountRef
                                    ' only: rows of another Date belong to that date's own header.
                                    If Not reader2("Date").Equals(reader("Date")) Then Continue While
                                    If Strings.Left(Convert.ToString(reader2("ExtRef")), 30) Is DBNull.Value Then
                                        ExtRef = ""
                                    Else
                                        ' ExtRef is cut to 30 characters and becomes the invoice's
                                        ' second reference.
                                        ExtRef = Strings.Left(Convert.ToString(reader2("ExtRef")), 30)
                                    End If
                                    ' Each missing field gets its own log entry and message, so
                                    ' one row can log up to three errors, and the last one stays
                                    ' in txtMessage.
                                    If reader2("VATAmount") Is DBNull.Value Then
                                        WriteLog("Error loading Purchase Batch Invoices To Sage - missing VATAmount", "Yes", "PurchaseInvoices", "Error", PInumber, "")
                                        txtMessage.Text = "Error loading Purchase Batch Invoices To Sage - missing VATAmount"
                                        PurchaseInvoiceOK = False
                                    End If
                                    If reader2("Value") Is DBNull.Value Then
                                        WriteLog("Error loading Purchase Batch Invoices To Sage  - missing Value", "Yes", "PurchaseInvoices", "Error", PInumber, "")
                                        txtMessage.Text = "Error loading Purchase Batch Invoices To Sage - missing Value"
                                        PurchaseInvoiceOK = False
                                    End If
                                    If reader2("TaxCode") Is DBNull.Value Then
                                        WriteLog("Error loading Purchase Batch Invoices To Sage - missing TaxCode", "Yes", "PurchaseInvoices", "Error", PInumber, "")
                                        txtMessage.Text = "Error loading Purchase Batch Invoices To Sage - missing TaxCode"
                                        PurchaseInvoiceOK = False
                                    End If

                                    If PurchaseInvoiceOK Then


                                        'set the properties for this batch item

                                        PurchaseInvoiceBatchItem = itemEntry.CreateBatchItem
                                        ' The instrument carries the whole invoice; the two
                                        ' suppress flags are set before any values so these checks
                                        ' do not raise exceptions while the invoice is filled in.
                                        PurchaseInvoice = PurchaseInvoiceBatchItem.Instrument
                                        PurchaseInvoice.SuppressExceedsCreditLimitException = True
                                        PurchaseInvoice.SuppressZeroGoodsTaxException = True
                                        ' The supplier is fetched again for every detail row, and
                                        ' its Reference prefixes each nominal narrative below.
                                        Dim InvoiceSupplier As Supplier = SupplierFactory.Factory.Fetch(SupplierRef)
                                        PurchaseInvoice.Supplier = InvoiceSupplier

                                        ' Invoice number and date come from the header row; net
                                        ' and tax values come from this detail row.
                                        PurchaseInvoice.InstrumentNo = PInumber
                                        PurchaseInvoice.SecondReferenceNo = ExtRef
                                        PurchaseInvoice.InstrumentDate = reader("Date")
                                        PurchaseInvoice.NetValue = CDbl(reader2("Value"))
                                        PurchaseInvoice.TaxValue = CDbl(reader2("VATAmount"))


                                        ' TaxCode is trimmed and converted with CInt, so a
                                        ' non-numeric code throws to the outer handler and ends
                                        ' the run; a numeric code with no match leaves the tax
                                        ' analysis untouched.
                                        Dim taxCode1 As TaxModule.TaxCode = TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(reader2("TaxCode"))))
                                        If Not taxCode1 Is Nothing Then
                                            ' Only the first existing tax analysis item is set,
                                            ' with the same Value and VATAmount already given to
                                            ' NetValue and TaxValue.
                                            Dim taxAnalysis1 As TradeLedger.TaxAnalysisItem = PurchaseInvoice.TaxAnalysisItems.First
                                            taxAnalysis1.TaxCode = taxCode1
                                            taxAnalysis1.Goods = CDbl(reader2("Value"))
                                            taxAnalysis1.TaxAmount = CDbl(reader2("VATAmount"))
                                        End If
                                        'Get the nominal information
                                        Dim cmd1 As OleDbCommand = ExcelPINominalConnection(PInumber, SupplierRef)
                                        ' The nominal query takes the same two keys as the detail
                                        ' query, so every detail row of an invoice reads the same
                                        ' full set of nominal rows.
                                        Dim reader1 As OleDbDataReader = cmd1.ExecuteReader()
                                        'read from column 3 in excel which has the analysis line
                                        linecount = 1
                                        While reader1.Read
                                            ' Nominal rows are filtered by the header's Date in
                                            ' the same way as detail rows.
                                            If Not reader1("Date").Equals(reader("Date")) Then Continue While
                                            If reader1("NomCode") Is DBNull.Value Then
                                                NominalCode = ""
                                            Else
                                                ' Codes, cost centres and departments are cut to 8
                                                ' characters and trimmed; a null becomes an empty
                                                ' string, which still goes into the filter.
                                                NominalCode = Trim(Strings.Left(reader1("NomCode"), 8))
                                            End If

                                            If reader1("CC") Is DBNull.Value Then
                                                CC = ""
                                            Else
                                                CC = Trim(Strings.Left(reader1("CC"), 8))
                                            End If

                                            If reader1("Dept") Is DBNull.Value Then
                                                Dept = ""
                                            Else
                                                Dept = Trim(Strings.Left(reader1("Dept"), 8))
                                            End If

                                            ' Account, cost centre and department must all match,
                                            ' and the first match is taken. If none match, First
                                            ' fails, the error is logged, the Amount is still set
                                            ' below, and the invoice is not committed.
                                            Dim nominalfilter As NominalCodes = NominalCodesFactory.Factory.CreateNew
                                            nominalfilter.Query.Filters.Add(New Filter("Reference", NominalCode))
                                            nominalfilter.Query.Filters.Add(New Filter("CostCentreCode", CC))
                                            nominalfilter.Query.Filters.Add(New Filter("DepartmentCode", Dept))

                                            If linecount = 1 Then
                                                'use the existing nominal record in the PI
                                                Dim nominal As Sage.Accounting.TradeLedger.NominalAnalysisItem = PurchaseInvoice.NominalAnalysisItems(0)
                                                Try
                                                    nominal.NominalSpecification = nominalfilter.First.NominalSpecification
                                                    desc = "PI / " + InvoiceSupplier.Reference + " " + Trim(reader1("Details"))
                                                    ' Unlike the added lines, this narrative is not cut
                                                    ' to 60 characters.
                                                    nominal.Narrative = desc


                                                Catch ex As System.Exception

                                                    WriteLog("Nominal information Is Not valid", "Yes", "PurchaseInvoices", "Error", PInumber, "")
                                                    ' First is queried again here, and only a missing
                                                    ' match rejects the invoice. If Details is null,
                                                    ' Trim throws after the specification is set, the
                                                    ' narrative stays unset and the invoice can still be
                                                    ' committed.
                                                    If nominalfilter.First Is Nothing Then PurchaseInvoiceOK = False
                                                    desc = ""

                                                End Try
                                                ' The amount is set even when the lookup failed, and
                                                ' a null Value throws to the outer handler.
                                                NominalValue = reader1("Value")
                                                nominal.Amount = NominalValue
                                                WriteLog("Batch added " + desc, "No", "PurchaseInvoices", "INFO", PInumber, "")

                                            Else
                                                'create a new nominal record in the purchase invoice

                                                Dim nominal1 As Sage.Accounting.TradeLedger.NominalAnalysisItem = PurchaseInvoice.NominalAnalysisItems.AddNew()

                                                Try

                                                    ' Added lines follow the same lookup and rejection
                                                    ' rules as the first, but their narrative is limited
                                                    ' to 60 characters.
                                                    nominal1.NominalSpecification = nominalfilter.First.NominalSpecification
                                                    desc = "PI / " + InvoiceSupplier.Reference + " " + Trim(reader1("Details"))
                                                    nominal1.Narrative = Strings.Left(desc, 60)

                                                Catch ex As System.Exception
                                                    WriteLog("Nominal information Is Not valid", "Yes", "PurchaseInvoices", "Error", PInumber, "")
                                                    If nominalfilter.First Is Nothing Then PurchaseInvoiceOK = False
                                                    desc = ""

                                                End Try
                                                NominalValue = reader1("Value")
                                                nominal1.Amount = NominalValue

                                                WriteLog("Batch added " + desc, "No", "PurchaseInvoices", "INFO", PInumber, "")

                                            End If

                                            ' Only rows of the header's date reach this increment,
                                            ' since rows of other dates continue before it.
                                            linecount = linecount + 1
                                        End While

                                        ' The nominal reader is closed for each batch item because
                                        ' a new one is opened for every detail row.
                                        reader1.Close()
                                        cmd1.Dispose()
                                        ' Authorisation is set to the enum member with value zero
                                        ' before the item is saved.
                                        PurchaseInvoice.Authorised = CType(0, AuthorisationTypeEnum)

                                        ' The item is saved and added to the entry's list, then
                                        ' item, entry and batch are each updated, so the batch
                                        ' Update runs once per item before any commit.
                                        PurchaseInvoiceBatchItem.SaveItem()
                                        itemEntry.PurchaseBatchItems.Add(PurchaseInvoiceBatchItem)
                                        PurchaseInvoiceBatchItem.Update()
                                        itemEntry.Update()

                                        PurchaseInvoiceBatch.Update()


                                    End If
                                End While
                                ' The detail reader and command are released only on the path
                                ' where the query succeeded.
                                reader2.Close()
                                cmd2.Dispose()
                                'Commits the batch

                                If PurchaseInvoiceOK = True Then
                                    ' Commit runs once per header after all its items, and only if
                                    ' no row failed the field checks or the nominal lookup.
                                    WriteLog("Post invoice transaction started", "No", "PurchaseInvoices", "INFO", PInumber, "")
                                    Try

                                        ' A failed commit is counted and logged, and the loop
                                        ' continues with the next header.
                                        PurchaseInvoiceBatch.Commit()
                                        WriteLog("Purchase Invoice " + SupplierRef + " " + PInumber + " committed ", "No", "PurchaseInvoices", "SUCCESS", PInumber, "")


                                    Catch exSage As Sage.Accounting.Exceptions.SageAccountingException

                                        WriteLog("Purchase Invoice " + SupplierRef + " " + PInumber + " commit failed " + exSage.Message, "Yes", "PurchaseInvoices", "Error", PInumber, "")
                                        txtMessage.Text = "Purchase Invoice " + SupplierRef + " " + PInumber + " commit failed"
                                        ErrorLoadingPurchaseInvoiceBatch = ErrorLoadingPurchaseInvoiceBatch + 1

                                    Catch ex As Exception

                                        ' Other exceptions get the same handling; the Sage handler
                                        ' is listed first so its exceptions reach that branch.
                                        WriteLog("Purchase Invoice " + SupplierRef + " " + PInumber + " commit failed" + ex.Message, "Yes", "PurchaseInvoices", "Error", PInumber, "")
                                        txtMessage.Text = "Purchase Invoice " + SupplierRef + " " + PInumber + " commit failed"
                                        ErrorLoadingPurchaseInvoiceBatch = ErrorLoadingPurchaseInvoiceBatch + 1

                                    End Try
                                End If

                            End If
                            ' processedCount rises for every loaded header, whatever its outcome.
                            processedCount = processedCount + 1

                            ' On every tenth loaded header the form shows LoadCount as it stands
                            ' before this header's increment, e.g. 9 after the tenth, and DoEvents
                            ' lets the window repaint during the run.
                            If (processedCount = 10) Then
                                txtMessage.Text = "Uploaded " + LoadCount.ToString + " Purchase Invoices To Sage"
                                System.Windows.Forms.Application.DoEvents()
                                processedCount = 0
                            End If

                        Else

                            ' Only the first header past the limit meets equality, so the limit
                            ' message is logged once.
                            If LoadCount = LoadLimit Then

                                WriteLog("You have reached the record load limit For this license code", "Yes", "PurchaseInvoices", "INFO", "", "")

                            End If
                        End If
                        LoadCount = LoadCount + 1

                    End If
                End While

            End If
            ' Reader and command are released here only when the loop ends without an uncaught
            ' exception.
            reader.Close()
            reader.Dispose()
            cmd.Dispose()
            ' The summary counts commit failures only; rejected invoices still end with the plain
            ' finished message.
            If ErrorLoadingPurchaseInvoiceBatch > 0 Then
                WriteLog("Finished loading Purchase Invoices To Sage With " + ErrorLoadingPurchaseInvoiceBatch.ToString + " errors.", "Yes", "PurchaseInvoices", "Error", "", "")
                txtMessage.Text = "Finished loading Purchase Invoices To Sage With " + ErrorLoadingPurchaseInvoiceBatch.ToString + " errors. Check log file."
            Else
                WriteLog("Finished loading Purchase Invoices To Sage", "No", "PurchaseInvoices", "INFO", "", "")
                txtMessage.Text = "Finished loading Purchase Invoices To Sage"
            End If


        Catch exSage As Sage.Accounting.Exceptions.SageAccountingException

            ' These handlers catch whatever escaped the per-invoice handling; batches committed
            ' earlier stay committed and the error count is not reported.
            WriteLog("Finished loading Purchase Invoices To Sage With errors" + exSage.Message, "Yes", "PurchaseInvoices", "Error", "", "")
            txtMessage.Text = "Finished loading Purchase Invoices To Sage With errors "

        Catch ex As Exception

            WriteLog("Finished loading Purchase Invoices To Sage With errors, .Net Error:  " + ex.Message, "Yes", "PurchaseInvoices", "ERROR", "", "")
            txtMessage.Text = "Finished loading Purchase Invoices To Sage with errors "

        End Try

        ' Collection runs after every outcome because it sits outside the Try; the second pass
        ' reclaims objects whose finalizers ran during the first wait.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Class
