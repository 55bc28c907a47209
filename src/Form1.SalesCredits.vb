' Loads sales credit notes from spreadsheet data into the Sage Accounting sales ledger as pending
' batches. UploadSalesCreditsToSage reads header rows through the command from
' ExcelSCHeaderConnection. For each complete header within LoadLimit, it creates a credit-note
' batch and reads detail, tax-code and nominal rows through three more OLE DB commands keyed by
' the header's reference and account. Rows whose Date differs from the header's are skipped. Each
' valid detail row becomes a batch item whose tax and nominal analysis lines come from those
' readers, and the batch is committed only if every detail row passed the field checks. Progress
' and failures go to WriteLog and txtMessage, with commit failures counted for the closing
' summary.
Imports System.IO
Imports System.Data.OleDb
Imports Sage
Imports Sage.Accounting
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.Common
Imports Sage.Accounting.TradeLedger
Imports Sage.Common
Imports Sage.ObjectStore
Imports System.Runtime.InteropServices
Imports InteractiveStudios.QlmLicenseLib

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Connector Code Written to follow a process flow as Follows
    '1. Open Input file for Header Records
    '2. For each Header Record open Input file for Detail Records
    '3. For each Detail Record create Header Record in Batch Table.
    '4. When each Header entered create Line in Batch Table.
    '5. If Header and Line complete commit Header


    Private Const SalesCredits As Integer = 1

    ''' <summary>
    ''' Runs the whole upload on the UI thread in one pass. Nested readers are opened per header and
    ''' per detail row, and are closed before moving on. Any exception not caught by an inner Try
    ''' lands in the outer Catch at the end and stops processing of all remaining headers.
    ''' </summary>
    Public Sub UploadSalesCreditsToSage()
        Dim SIH_Ref As String
        Dim SIH_ExternalRef As String
        Dim SIH_AcctRef As String
        Dim NOMCode As String
        Dim CCode As String
        Dim DCode As String
        Dim ValidFlag As Boolean
        Dim DetailFlag As Boolean
        Dim HeaderFound As Boolean

        Try

            ValidFlag = False
            DetailFlag = False
            HeaderFound = False


            WriteLog("Starting Loading Sales Credit Note To Sage", "No", "SalesCredits", "INFO", "", "")

            Dim ActiveBatchEntry As Sage.Accounting.SalesLedger.PendingSalesUnspecifiedBatchEntry = Nothing
            Dim SCNoteInstrument As Sage.Accounting.SalesLedger.SalesCreditNoteInstrument = Nothing
            Dim SCNoteSpecifiedEntry As Sage.Accounting.SalesLedger.PendingSalesCreditNoteBatchEntry
            Dim SCNoteBatchItem As Sage.Accounting.SalesLedger.PendingSalesCreditNoteBatchItem

            Dim NumberOfBatchErrors As Integer
            Dim RecordCount As Integer
            Dim LineRecordCount As Integer
            Dim TaxLineCount As Integer
            Dim LoadCount As Integer
            Dim BatchRef As String

            ' RecordCount counts every complete header row, including those past the limit, so the
            ' limit message fires once. LoadCount counts loaded headers between progress
            ' refreshes.
            NumberOfBatchErrors = 0
            LoadCount = 0
            RecordCount = 0
            LineRecordCount = 1

            'Script to open Excel Worksheet and import Sales Credit header details
            Dim excelSCHeadercon As OleDb.OleDbCommand = ExcelSCHeaderConnection()
            Dim SCHeaderReader As OleDbDataReader
            'Start SCHeaderReader connection

            SCHeaderReader = excelSCHeadercon.ExecuteReader
            ' An empty header result skips straight to closing the reader and logs a normal
            ' finish.
            If SCHeaderReader.HasRows Then

                While SCHeaderReader.Read()

                    ' A header row is usable only when InvRef is non-null and non-empty and
                    ' AccountRef and Date are non-null. Rows failing any test are ignored entirely
                    ' and do not advance RecordCount.
                    HeaderFound = True

                    ' Or evaluates both sides. DBNull.ToString yields an empty string, so a null
                    ' InvRef is caught by either test.
                    If SCHeaderReader("InvRef") Is DBNull.Value Or SCHeaderReader("InvRef").ToString = "" Then
                        HeaderFound = False
                    End If

                    If SCHeaderReader("AccountRef") Is DBNull.Value Then
                        HeaderFound = False
                    End If

                    If SCHeaderReader("Date") Is DBNull.Value Then
                        HeaderFound = False
                    End If

                    If HeaderFound Then

                        ' The reference is cut to 30 characters and used as the batch title, the
                        ' instrument number and the key passed to the detail, tax and nominal
                        ' queries. For example, a 35-character InvRef is matched by its first 30
                        ' characters only.
                        SIH_Ref = Microsoft.VisualBasic.Left(Convert.ToString(SCHeaderReader("InvRef")), 30)
                        SIH_AcctRef = SCHeaderReader("AccountRef")

                        'Make sure we do not import more records than the license load limit
                        If RecordCount < LoadLimit Then

                            ' A new batch is created and saved with Update before any detail is
                            ' read. A header whose details later fail validation therefore still
                            ' leaves this uncommitted batch behind.
                            ActiveBatchEntry = PendingSalesUnspecifiedBatchEntriesFactory.Factory.FetchAllBatches().AddNew()

                            ActiveBatchEntry.BatchTitle = "Credit Batch " & SIH_Ref & ""

                            ' Each header gets its own credit-note batch declared to hold one
                            ' item.
                            ActiveBatchEntry.BatchType = Sage.Accounting.TradingAccountEntryTypeEnum.TradingAccountEntryTypeCreditNote
                            ActiveBatchEntry.ExpectedBatchItemCount = 1

                            LineRecordCount = SCHeaderReader("Lines")

                            Dim NetValue As Double = SCHeaderReader("NETTot")
                            Dim VATValue As Double = SCHeaderReader("VATTot")
                            Dim TotalValue As Double

                            ' The expected total is header net plus header VAT. For example,
                            ' NETTot 100 and VATTot 20 give an ExpectedBatchTotal of 120.
                            TotalValue = NetValue + VATValue

                            ActiveBatchEntry.ExpectedBatchTotal = TotalValue
                            ActiveBatchEntry.CreationDate = Date.Today
                            ActiveBatchEntry.BatchUserName = Sage.Accounting.Application.ActiveUserName
                            ActiveBatchEntry.UserNumber = Sage.Accounting.Application.ActiveUserNumber
                            ActiveBatchEntry.Update()

                            'Assign the active data entry to the Pending Credit Note data entry
                            SCNoteSpecifiedEntry = ActiveBatchEntry.SpecifiedEntry

                            'Begin looping through Lines for this credit
                            Dim excelSCDetailCon As OleDb.OleDbCommand = ExcelSCDetailConnection(SIH_Ref, SIH_AcctRef)

                            Dim SCDetailReader As OleDbDataReader
                            ' If the detail query throws, the error is logged and shown, and
                            ' DetailFlag stays False. No items are added and no commit is tried
                            ' for this header, and NumberOfBatchErrors is not incremented.
                            Try
                                SCDetailReader = excelSCDetailCon.ExecuteReader
                                DetailFlag = True
                            Catch ex As Exception
                                DetailFlag = False
                                WriteLog("Sales Credit " & SIH_Ref & " Error getting data from Excel - numeric format ", "Yes", "SalesCredits", "ERROR", SIH_Ref, "")
                                txtMessage.Text = "Sales Credit " & SIH_Ref & " Error getting data from Excel - numeric format"
                            End Try

                            If DetailFlag Then
                                ' ValidFlag is set only here and cleared by any detail row missing
                                ' VATAmount, Value or TaxCode. Once cleared, later rows of this
                                ' credit are skipped and the batch is not committed.
                                ValidFlag = True

                                ' Every detail row that passes validation becomes its own batch
                                ' item.
                                While SCDetailReader.Read()
                                    ' The detail, tax and nominal queries match InvRef and AccountRef
                                    ' only: rows of another Date belong to that date's own header.
                                    If Not SCDetailReader("Date").Equals(SCHeaderReader("Date")) Then Continue While

                                    If Microsoft.VisualBasic.Left(Convert.ToString(SCDetailReader("ExtRef")), 30) Is DBNull.Value Then
                                        SIH_ExternalRef = ""
                                    Else
                                        SIH_ExternalRef = Microsoft.VisualBasic.Left(Convert.ToString(SCDetailReader("ExtRef")), 30)
                                    End If


                                    ' The three checks are independent, so a row missing several
                                    ' fields logs one error per missing field. The last message
                                    ' wins in txtMessage.
                                    If SCDetailReader("VATAmount") Is DBNull.Value Then
                                        WriteLog("Error loading Sales Credits To Sage - missing VATAmount", "Yes", "SalesCredits", "ERROR", SIH_Ref, "")
                                        txtMessage.Text = "Error loading Sales Credits To Sage - missing VATAmount"
                                        ValidFlag = False
                                    End If

                                    If SCDetailReader("Value") Is DBNull.Value Then
                                        WriteLog("Error loading Sales Credits To Sage  - missing Value", "Yes", "SalesCredits", "ERROR", SIH_Ref, "")
                                        txtMessage.Text = "Error loading Sales Credits To Sage - missing Value"
                                        ValidFlag = False
                                    End If

                                    If SCDetailReader("TaxCode") Is DBNull.Value Then
                                        WriteLog("Error loading Sales Credits To Sage - missing TaxCode", "Yes", "SalesCredits", "ERROR", SIH_Ref, "")
                                        txtMessage.Text = "Error loading Sales Credits To Sage - missing TaxCode"
                                        ValidFlag = False
                                    End If

                                    ' Once ValidFlag is False, the item-building block is skipped
                                    ' for this and all following detail rows of the current
                                    ' header.
                                    If ValidFlag Then

                                        'Create a new pending batch item
                                        SCNoteBatchItem = SCNoteSpecifiedEntry.CreateBatchItem()

                                        'Get a reference to the Data entry for this item
                                        SCNoteInstrument = SCNoteBatchItem.Instrument

                                        ' Credit-limit and zero-goods-tax checks are switched off
                                        ' so such credits are accepted by the instrument rather
                                        ' than raising exceptions.
                                        SCNoteInstrument.SuppressExceedsCreditLimitException = True
                                        SCNoteInstrument.SuppressZeroGoodsTaxException = True

                                        Dim TheCustomer As Sage.Accounting.SalesLedger.Customer
                                        ' The customer is fetched by the header's AccountRef once
                                        ' per detail row. Its Reference is later used to build the
                                        ' narrative strings.
                                        TheCustomer = Sage.Accounting.SalesLedger.CustomerFactory.Factory.Fetch(SIH_AcctRef)

                                        SCNoteInstrument.Customer = TheCustomer
                                        SCNoteInstrument.InstrumentNo = SIH_Ref
                                        SCNoteInstrument.SecondReferenceNo = SIH_ExternalRef

                                        ' Instrument and due dates come from the header row.
                                        ' DueDate is left at the instrument's default when the
                                        ' header value is null.
                                        SCNoteInstrument.InstrumentDate = SCHeaderReader("Date")

                                        If Not SCHeaderReader("DueDate") Is DBNull.Value Then
                                            SCNoteInstrument.DueDate = SCHeaderReader("DueDate")
                                        End If

                                        ' The item's net and tax totals come from the detail row,
                                        ' while the analysis lines below come from the separate
                                        ' tax and nominal readers.
                                        SCNoteInstrument.NetValue = SCDetailReader("Value")
                                        SCNoteInstrument.TaxValue = SCDetailReader("VATAmount")

                                        'Script to open Excel Worksheet and import Sales Credit tax code details
                                        Dim excelSCTaxCodeCon As OleDb.OleDbCommand = ExcelSCTaxCodeConnection(SIH_Ref, SIH_AcctRef)

                                        Dim SCTaxCodeReader As OleDbDataReader
                                        'Start SCTaxCodeReader connection

                                        SCTaxCodeReader = excelSCTaxCodeCon.ExecuteReader

                                        ' The tax and nominal queries take only the reference and
                                        ' account, not the detail row. Each batch item built here
                                        ' is given the full set of matching tax and nominal lines.
                                        TaxLineCount = 1

                                        ' TaxLineCount rises only for rows with the header's date,
                                        ' because Continue skips the increment. For example, rows
                                        ' dated D1, D2, D1 under a D1 header make the first row
                                        ' fill the default line, skip the second, and add a new
                                        ' line for the third.
                                        While SCTaxCodeReader.Read()
                                            If Not SCTaxCodeReader("Date").Equals(SCHeaderReader("Date")) Then Continue While
                                            ' The tax code is trimmed and converted with CInt, and
                                            ' this line sits outside the inner Try blocks. A
                                            ' non-numeric code throws to the method's outer Catch
                                            ' and ends the whole upload.
                                            Dim SCLineTaxCode As Sage.Accounting.TaxModule.TaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(CInt(Trim(SCTaxCodeReader("TaxCode"))))

                                            ' The instrument already holds one tax analysis line.
                                            ' The first matching row fills it in, and later rows
                                            ' append new lines.
                                            If TaxLineCount = 1 Then
                                                Try

                                                    ' A tax code that the factory does not find leaves
                                                    ' the default tax line unchanged.
                                                    If Not SCLineTaxCode Is Nothing Then
                                                        'Locate the default line
                                                        Dim taxAnalysisItem As TaxAnalysisItem = SCNoteInstrument.TaxAnalysisItems.First


                                                        ' BatchRef is built as "SC / " plus the customer
                                                        ' reference plus the trimmed tax code. It is used
                                                        ' only in the log text here.
                                                        BatchRef = "SC / " & TheCustomer.Reference & " " & Trim(SCTaxCodeReader("TaxCode"))

                                                        taxAnalysisItem.TaxCode = SCLineTaxCode
                                                        taxAnalysisItem.Goods = SCTaxCodeReader("Value")
                                                        taxAnalysisItem.TaxAmount = SCTaxCodeReader("VATAmount")
                                                    End If
                                                Catch ex As Exception
                                                    ' Tax line failures are logged at INFO level and do
                                                    ' not clear ValidFlag, so the credit is still saved
                                                    ' and committed without that line.
                                                    WriteLog("Problem adding Batch " & BatchRef & " TaxCode details incorrect - " & SCTaxCodeReader("TaxCode") & "", "Yes", "SalesCredits", "INFO", SIH_Ref, "")
                                                End Try
                                            Else
                                                ' Follow-on tax rows add a fresh analysis line with
                                                ' the row's code, goods value and VAT amount.
                                                Try
                                                    'If we have multiple lines then they need to be added manually

                                                    Dim taxAnalysisItem As Sage.Accounting.TradeLedger.TaxAnalysisItem = SCNoteInstrument.TaxAnalysisItems.AddNew()


                                                    BatchRef = "SC / " & TheCustomer.Reference & " " & Trim(SCTaxCodeReader("TaxCode"))

                                                    taxAnalysisItem.TaxCode = SCLineTaxCode
                                                    taxAnalysisItem.Goods = SCTaxCodeReader("Value")
                                                    taxAnalysisItem.TaxAmount = SCTaxCodeReader("VATAmount")
                                                Catch ex As Exception
                                                    WriteLog("Problem adding Batch " & BatchRef & " TaxCode details incorrect - " & SCTaxCodeReader("TaxCode") & "", "Yes", "SalesCredits", "INFO", SIH_Ref, "")
                                                End Try
                                            End If

                                            TaxLineCount += 1
                                        End While
                                        'End SCTaxCodeReader connection
                                        excelSCTaxCodeCon.Dispose()
                                        ' The command is disposed before its reader is closed. The
                                        ' same order is used for the nominal, detail and header
                                        ' readers below.
                                        SCTaxCodeReader.Close()

                                        'Script to open Excel Worksheet and import Sales Credit nominal details
                                        Dim excelSCNominalCon As OleDb.OleDbCommand = ExcelSCNominalConnection(SIH_Ref, SIH_AcctRef)

                                        Dim SCNominalReader As OleDbDataReader

                                        'Start SCNominalReader connection

                                        SCNominalReader = excelSCNominalCon.ExecuteReader

                                        ' LineRecordCount is reset here so that the first nominal
                                        ' row with the header's date reuses the instrument's
                                        ' existing line at index 0.
                                        LineRecordCount = 1

                                        While SCNominalReader.Read()
                                            If Not SCNominalReader("Date").Equals(SCHeaderReader("Date")) Then Continue While


                                            ' Nominal, cost centre and department codes are each
                                            ' cut to 8 characters and trimmed. A null value
                                            ' becomes an empty string, which is then used as a
                                            ' filter value.
                                            If SCNominalReader("NomCode") Is DBNull.Value Then
                                                NOMCode = ""
                                            Else
                                                NOMCode = Trim(Microsoft.VisualBasic.Left(SCNominalReader("NomCode"), 8))
                                            End If


                                            If SCNominalReader("CC") Is DBNull.Value Then
                                                CCode = ""
                                            Else
                                                CCode = Trim(Microsoft.VisualBasic.Left(SCNominalReader("CC"), 8))
                                            End If

                                            If SCNominalReader("Dept") Is DBNull.Value Then
                                                DCode = ""
                                            Else
                                                DCode = Trim(Microsoft.VisualBasic.Left(SCNominalReader("Dept"), 8))
                                            End If

                                            'Look up the NOMCode in Sage
                                            Dim SCNominalCodeSearch As NominalLedger.NominalCodes = NominalLedger.NominalCodesFactory.Factory.CreateNew()
                                            ' The search matches on all three codes together, and
                                            ' First takes the first match as the line's nominal
                                            ' specification.
                                            SCNominalCodeSearch.Query.Filters.Add(New Filter("Reference", NOMCode))
                                            SCNominalCodeSearch.Query.Filters.Add(New Filter("CostCentreCode", CCode))
                                            SCNominalCodeSearch.Query.Filters.Add(New Filter("DepartmentCode", DCode))

                                            ' As with tax lines, the first matching nominal row
                                            ' fills the instrument's default line and later rows
                                            ' are added with AddNew.
                                            If LineRecordCount = 1 Then
                                                Try
                                                    Dim nominalAnalysisItem As TradeLedger.NominalAnalysisItem = SCNoteInstrument.NominalAnalysisItems(0)
                                                    nominalAnalysisItem.NominalSpecification = SCNominalCodeSearch.First.NominalSpecification

                                                    ' The narrative is "SC / " plus the customer
                                                    ' reference plus the trimmed Details, cut to 60
                                                    ' characters. For example, customer ABC001 and
                                                    ' Details "Returned goods" give "SC / ABC001
                                                    ' Returned goods".
                                                    BatchRef = "SC / " & TheCustomer.Reference & " " & Trim(SCNominalReader("Details"))
                                                    nominalAnalysisItem.Narrative = Microsoft.VisualBasic.Left(BatchRef, 60)

                                                    Dim NominalValue As Double = SCNominalReader("Value")
                                                    nominalAnalysisItem.Amount = NominalValue

                                                    WriteLog("Batch added " & BatchRef, "No", "SalesCredits", "INFO", SIH_Ref, "")
                                                Catch ex As Exception
                                                    ' Any failure in the lookup or assignment is logged
                                                    ' at ERROR level and that nominal line is left as it
                                                    ' was. ValidFlag is not cleared, so the credit still
                                                    ' goes on to be saved and committed.
                                                    WriteLog("Problem adding Batch " & BatchRef & " Nominal details incorrect - " & NOMCode & ":" & CCode & ":" & DCode & "", "Yes", "SalesCredits", "ERROR", SIH_Ref, "")
                                                End Try
                                            Else
                                                Try
                                                    ' Follow-on nominal rows each get a new analysis
                                                    ' line with their own nominal specification,
                                                    ' narrative and amount.
                                                    Dim nominalAnalysisItem As Sage.Accounting.TradeLedger.NominalAnalysisItem = SCNoteInstrument.NominalAnalysisItems.AddNew()

                                                    nominalAnalysisItem.NominalSpecification = SCNominalCodeSearch.First.NominalSpecification
                                                    BatchRef = "SC / " & TheCustomer.Reference & " " & Trim(SCNominalReader("Details"))
                                                    nominalAnalysisItem.Narrative = Microsoft.VisualBasic.Left(BatchRef, 60)

                                                    Dim NominalValue As Double = SCNominalReader("Value")
                                                    nominalAnalysisItem.Amount = NominalValue


                                                    WriteLog("Batch added " & BatchRef, "No", "SalesCredits", "INFO", SIH_Ref, "")
                                                Catch ex As Exception
                                                    WriteLog("Problem adding Batch " & BatchRef & " Nominal details incorrect - " & NOMCode & ":" & CCode & ":" & DCode & "", "Yes", "SalesCredits", "ERROR", SIH_Ref, "")
                                                End Try
                                            End If

                                            ' Only rows with the header's date reach this
                                            ' increment, so skipped rows never decide which branch
                                            ' the next row takes.
                                            LineRecordCount += 1
                                        End While
                                        'End SCNominalReader connection
                                        excelSCNominalCon.Dispose()
                                        SCNominalReader.Close()

                                        'Add Batch Item to batch
                                        SCNoteBatchItem.SaveItem()
                                        ' The item is saved, attached to the specified entry, and
                                        ' then the item, the entry and the batch are updated in
                                        ' turn. This persists the new item under the batch before
                                        ' the next detail row or the commit.
                                        SCNoteSpecifiedEntry.SalesBatchItems.Add(SCNoteBatchItem)
                                        SCNoteBatchItem.Update()
                                        SCNoteSpecifiedEntry.Update()
                                        ActiveBatchEntry.Update()

                                    End If

                                End While
                                'End SCDetailReader connection
                                excelSCDetailCon.Dispose()
                                SCDetailReader.Close()

                                ' The commit runs once per header, after all detail rows have been
                                ' read, and only if none of them cleared ValidFlag.
                                If ValidFlag Then
                                    WriteLog("Post Credit transaction started", "No", "SalesCredits", "INFO", SIH_Ref, "")

                                    Try
                                        ' A failed commit is logged at FAIL level, shown, and
                                        ' counted in NumberOfBatchErrors. The loop then continues
                                        ' with the next header.
                                        ActiveBatchEntry.Commit()
                                        WriteLog("Sales Credit " & SIH_AcctRef & " " & SIH_Ref & " committed ", "Yes", "SalesCredits", "INFO", SIH_Ref, "")

                                    Catch cex As Sage.Accounting.Exceptions.SageAccountingException
                                        WriteLog("Sales Credit " & SIH_AcctRef & " " & SIH_Ref & " commit failed " & cex.Message, "Yes", "SalesCredits", "FAIL", SIH_Ref, "")
                                        txtMessage.Text = "Sales Credit " & SIH_AcctRef & " " & SIH_Ref & " commit failed"
                                        ' The Sage-specific exception is caught before the general
                                        ' one, so Sage errors are reported through the first
                                        ' handler.
                                        NumberOfBatchErrors = NumberOfBatchErrors + 1

                                    Catch ex As Exception
                                        WriteLog("Sales Credit " & SIH_AcctRef & " " & SIH_Ref & " commit failed" & ex.Message, "Yes", "SalesCredits", "FAIL", SIH_Ref, "")
                                        txtMessage.Text = "Sales Credit " & SIH_AcctRef & " " & SIH_Ref & " commit failed"
                                        NumberOfBatchErrors = NumberOfBatchErrors + 1

                                    End Try
                                End If
                            End If


                            ' Every tenth loaded header refreshes the progress text and pumps UI
                            ' messages. RecordCount has not yet been incremented for the current
                            ' header, so the tenth shows "Uploaded 9".
                            LoadCount += 1
                            If LoadCount = 10 Then
                                txtMessage.Text = "Uploaded " & RecordCount.ToString & " Sales Credits To Sage"
                                System.Windows.Forms.Application.DoEvents()
                                LoadCount = 0
                            End If

                        ElseIf RecordCount = LoadLimit Then
                            ' This fires only on the header whose RecordCount equals LoadLimit.
                            ' Later headers are skipped silently because RecordCount keeps rising
                            ' past the limit. For example, with LoadLimit 5, headers 0 to 4 load,
                            ' the sixth logs this message and the rest are ignored.
                            WriteLog("You have reached the record load limit for this license code", "Yes", "SalesCredits", "INFO", SIH_Ref, "")


                        End If

                        ' The counter advances for every complete header, whether loaded or beyond
                        ' the limit.
                        RecordCount += 1

                    End If
                    ' Pumping messages after each header row keeps the form responsive during a
                    ' long upload.
                    System.Windows.Forms.Application.DoEvents()

                End While
            End If
            'End SCHeaderReader connection
            SCHeaderReader.Close()
            excelSCHeadercon.Dispose()

            ' The summary reports only commit failures. Detail validation, tax and nominal line
            ' errors are in the log but not in this count.
            If NumberOfBatchErrors > 0 Then
                WriteLog("Finished loading Sales Credits To Sage with " & NumberOfBatchErrors.ToString & " errors.", "Yes", "SalesCredits", "ERROR", "", "")
                txtMessage.Text = "Finished loading Sales Credits To Sage with " & NumberOfBatchErrors.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Sales Credits To Sage", "No", "SalesCredits", "INFO", "", "")
                txtMessage.Text = "Finished loading Sales Credits To Sage"
            End If
        Catch cex As Sage.Accounting.Exceptions.SageAccountingException
            ' Reaching either outer handler ends the upload part-way. Headers already committed
            ' stay committed, and the rest are not processed.
            WriteLog("Finished loading Sales Credits To Sage with errors" & cex.Message, "Yes", "SalesCredits", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Credits To Sage with errors "
        Catch nex As Exception
            WriteLog("Finished loading Sales Credits To Sage with errors, .Net Error: " & nex.Message, "Yes", "SalesCredits", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Credits To Sage with errors "
        End Try
        ' Running collect and wait twice lets objects that only become unreachable after their
        ' finalizers ran in the first pass be reclaimed in the second.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Class
