' Reads receipt and payment rows through OleDb readers and posts each valid row to the Sage cash
' book as a sales bank receipt or sales bank payment instrument. When a row gives an invoice
' reference, the posted instrument is then allocated against that invoice.
' UploadSalesReceiptsToSage and UploadSalesPaymentsToSage run the same per-row sequence: read and
' trim the cells, reject rows missing an account, bank or numeric value, build and Update the
' instrument, then allocate. Both share the salesAllocationAdjustment field with
' SalesAllocationsAdjustment_Warnings, so each assigns that field before attaching the handler and
' detaches it once the allocation attempt ends. Progress and outcome go to WriteLog and to
' txtMessage, and save failures for a row are counted rather than stopping the run.
Imports System.Data.OleDb
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.Exceptions
Imports Sage.Common

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Const SalesReceipts As Integer = 128

#Region "Sales Receipts"

    ''' <summary>
    ''' Processes rows in reader order. A row is posted only when AccountRef and BankCode are
    ''' present, Value is numeric and the cash book module is enabled. Rows lacking an account or
    ''' bank are skipped without logging or counting, while a non-numeric Value is logged and
    ''' counted. Any exception outside the per-row save block falls to the outer handlers and ends
    ''' the run, leaving the remaining rows unread. Examples are a Date cell that cannot convert to
    ''' DateTime or a failure fetching the cash book module.
    ''' </summary>
    Public Sub UploadSalesReceiptsToSage()
        ' blnData is set to True at the start of each row and cleared by any failed check. It is
        ' the only gate between reading a row and posting it.
        Dim blnData As Boolean = False

        Dim invoiceNumber As String
        Dim reference As String
        Dim secondreference As String
        Dim customerAccount As String
        Dim bankCode As String
        Dim datein As DateTime
        Dim value As Double

        Dim invcurrent As SalesBankReceiptInstrument
        Dim customercurrent As Customer

        Try
            WriteLog("Starting Loading Sales Receipts To Sage", "No", "SalesReceipts", "INFO", "", "")

            ' erroredRecords counts rows whose value check or save failed. Allocation failures are
            ' logged but not counted, because the instrument is already saved by then.
            ' savedRecords counts rows toward the next progress refresh, and totalRecords counts
            ' every row that reached the save attempt, whether it succeeded or not.
            Dim erroredRecords As Integer = 0
            Dim savedRecords As Integer = 0
            Dim totalRecords As Integer = 0
            Dim olecmdSHtoSI As OleDbCommand = ExcelSRHeaderConnection()
            Dim rdr As OleDbDataReader = olecmdSHtoSI.ExecuteReader

            If rdr.HasRows = True Then
                Do While rdr.Read()
                    blnData = True

                    ' A null or empty InvoiceRef leaves invoiceNumber as "", which later skips the
                    ' allocation step; otherwise the first 30 characters are kept.
                    If rdr.Item("InvoiceRef") Is DBNull.Value Or rdr.Item("InvoiceRef").ToString = "" Then
                        invoiceNumber = ""
                    Else
                        ' Left returns the whole string when it is shorter than 30 characters, so
                        ' "INV1" stays "INV1" and only longer values are cut.
                        invoiceNumber = Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("InvoiceRef")), 30)
                    End If

                    ' A null AccountRef blocks the row without any log entry or error count.
                    If rdr.Item("AccountRef") Is DBNull.Value Then
                        blnData = False
                    End If

                    If rdr.Item("BankCode") Is DBNull.Value Or rdr.Item("BankCode").ToString = "" Then
                        blnData = False
                    End If

                    If Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("Reference")), 30) Is DBNull.Value Then
                        reference = ""
                    Else
                        ' reference becomes the instrument's InstrumentNo and later the filter
                        ' that finds the posted receipt among the credit entries, so both use the
                        ' same truncated text.
                        reference = Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("Reference")), 30)
                    End If

                    If Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("SecondRef")), 30) Is DBNull.Value Then
                        secondreference = ""
                    Else
                        secondreference = Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("SecondRef")), 30)
                    End If

                    ' Undated rows are posted with Clock.Today as both the instrument date and the
                    ' allocation date.
                    If rdr.Item("Date") Is DBNull.Value Then
                        datein = Clock.Today
                    Else
                        ' Assigned through implicit conversion, so a cell that cannot convert to
                        ' DateTime throws here, outside the per-row Try, and ends the whole run.
                        datein = rdr.Item("Date")
                    End If

                    ' A blank or non-numeric Value cell fails this row only: it is logged and
                    ' counted as an error, and the run goes on with the next row.
                    If IsNumeric(rdr.Item("Value")) Then
                        value = rdr.Item("Value")
                    ElseIf blnData = True Then
                        WriteLog("Sales Receipt " & rdr.Item("AccountRef") & " " & reference & " save failed - Value is not a number", "Yes", "SalesReceipts", "ERROR", reference, "")
                        erroredRecords = erroredRecords + 1
                        blnData = False
                    End If

                    If blnData = True Then
                        customerAccount = rdr.Item("AccountRef")
                        bankCode = Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("BankCode")), 30)

                        ' A new instrument is created for each row, so nothing from the previous
                        ' row's instrument carries over.
                        invcurrent = SalesBankReceiptInstrumentFactory.Factory.CreateNew
                        Dim cshbkmod As CashBookModule = CashBookModuleFactory.Factory.Fetch()

                        ' When the cash book module is not enabled, the row is dropped silently,
                        ' with no log entry, no error count and no progress count.
                        If cshbkmod.Enabled = True Then

                            Dim bnk As Banks
                            bnk = BanksFactory.Factory.CreateNew

                            ' The bank is looked up by matching BankCode against the bank Name,
                            ' and the first match becomes the instrument's bank.
                            bnk.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", bankCode))
                            bnk.Find()
                            invcurrent.Bank = bnk.First
                            ' Both flags are set before Update so that they apply when the
                            ' instrument is saved.
                            invcurrent.SuppressExceedsCreditLimitException = True
                            invcurrent.NoTransactionsWarningProcessed = True
                            ' When no customer matches the account, Customer is left unset on the
                            ' instrument, and whatever Update then throws is handled by the
                            ' catches below.
                            customercurrent = CustomerFactory.Factory.Fetch(customerAccount)
                            If Not customercurrent Is Nothing Then
                                invcurrent.Customer = customercurrent
                            End If

                            invcurrent.InstrumentDate = datein
                            invcurrent.InstrumentNo = reference
                            invcurrent.SecondReferenceNo = secondreference
                            invcurrent.NetValue = value

                            WriteLog("Post Sales Receipt started", "No", "SalesReceipts", "INFO", "", "")

                            Try
                                ' Only an exception from Update or the lines before the allocation
                                ' block reaches the catches below, because the allocation has its
                                ' own Try.
                                invcurrent.Update()

                                WriteLog("Sales Receipt " & customerAccount & " " & reference & " saved ", "No", "SalesReceipts", "INFO", reference, "")
                                Dim strPostRef As String
                                strPostRef = invcurrent.PostingReference.ToString

                                If Not invoiceNumber = "" Then
                                    WriteLog("Sales Receipt " & customerAccount & " " & reference & " - Invoice no " & invoiceNumber & " provided - allocation started... ", "No", "SalesReceipts", "INFO", reference, "")
                                    Try
                                        ' The adjustment is held in the field, not a local,
                                        ' because SalesAllocationsAdjustment_Warnings reads it
                                        ' through Me while Validate and Allocate run.
                                        salesAllocationAdjustment = SalesAllocationAdjustmentFactory.Factory.CreateNew
                                        AddHandler salesAllocationAdjustment.Warnings, AddressOf SalesAllocationsAdjustment_Warnings

                                        salesAllocationAdjustment.Customer = customercurrent
                                        salesAllocationAdjustment.AllocationDate = datein

                                        ' PadLeft widens the invoice number to ten characters with
                                        ' leading zeros, so "1234" becomes "0000001234"; a value
                                        ' already ten or more characters long is unchanged.
                                        Dim filter As New Sage.ObjectStore.Filter("InstrumentNo", invoiceNumber.PadLeft(10, "0"c))
                                        ' The debit side is the invoice, found by its padded
                                        ' number.
                                        salesAllocationAdjustment.DebitEntries.Query.Filters.Add(filter)
                                        salesAllocationAdjustment.DebitEntries.Find()
                                        ' The handler is reset after Find, over the freshly found
                                        ' entries, and before any amount is set on them.
                                        salesAllocationAdjustment.ResetDebitAllocationHandler(salesAllocationAdjustment.SalesDebitEntries)

                                        ' The first matching invoice entry is asked to take the
                                        ' full receipt value.
                                        salesAllocationAdjustment.DebitEntries.First.AllocateThisTime = value

                                        ' The credit side is the receipt just posted, found by the
                                        ' same reference written to InstrumentNo above.
                                        salesAllocationAdjustment.CreditEntries.Query.Filters.Add(New Sage.ObjectStore.Filter("InstrumentNo", reference))
                                        salesAllocationAdjustment.CreditEntries.Find()
                                        salesAllocationAdjustment.ResetCreditAllocationHandler(salesAllocationAdjustment.SalesCreditEntries)

                                        ' Giving the credit side the same amount as the debit side
                                        ' makes both sides of the allocation equal.
                                        salesAllocationAdjustment.CreditEntries.First.AllocateThisTime = value

                                        ' Validate runs before Allocate. Warnings raised meanwhile
                                        ' go to SalesAllocationsAdjustment_Warnings, which can
                                        ' reduce credit allocations or generate a discount
                                        ' instrument before the allocation is committed.
                                        salesAllocationAdjustment.Validate()

                                        salesAllocationAdjustment.Allocate()

                                        WriteLog("Sales Receipt " & customerAccount & " " & reference & " Allocation committed for invoice " & invoiceNumber, "No", "SalesReceipts", "SUCCESS", reference, "")
                                    Catch ex As Exception
                                        ' An allocation failure is logged only; the receipt stays
                                        ' saved and erroredRecords is unchanged.
                                        WriteLog("Sales Receipt " & customerAccount & " " & reference & " Allocation failed for invoice " & invoiceNumber, "Yes", "SalesReceipts", "ERROR", reference, "")
                                    Finally
                                        ' Detaching in Finally runs on both outcomes, so no row's
                                        ' adjustment keeps the handler after the field is replaced
                                        ' by the next row's.
                                        RemoveHandler salesAllocationAdjustment.Warnings, AddressOf SalesAllocationsAdjustment_Warnings
                                    End Try

                                Else
                                    WriteLog("Sales Receipt " & customerAccount & " " & reference & " no Invoice provided - no allocation possible ", "Yes", "SalesReceipts", "INFO", reference, "")
                                End If

                            Catch SDOex As SageAccountingException
                                WriteLog("Sales Receipt " & customerAccount & " " & reference & " save failed " & SDOex.Message, "Yes", "SalesReceipts", "ERROR", reference, "")

                                txtMessage.Text = "Sales Receipt " & customerAccount & " " & reference & " save failed"
                                erroredRecords = erroredRecords + 1
                            Catch ex As Exception
                                WriteLog("Sales Receipt " & customerAccount & " " & reference & " save failed" & ex.Message, "Yes", "SalesReceipts", "ERROR", reference, "")

                                txtMessage.Text = "Sales Receipt " & customerAccount & " " & reference & " save failed"
                                erroredRecords = erroredRecords + 1
                            End Try

                            ' Incremented whether the save succeeded or failed.
                            savedRecords = savedRecords + 1

                            ' Every tenth processed row refreshes txtMessage, and DoEvents lets
                            ' the form repaint and handle input during the long loop. totalRecords
                            ' is read before its increment below, so the message shows 9 on the
                            ' tenth row and 19 on the twentieth.
                            If savedRecords = 10 Then
                                txtMessage.Text = "Uploaded " & totalRecords.ToString & " Sales Receipts To Sage"
                                System.Windows.Forms.Application.DoEvents()
                                savedRecords = 0
                            End If

                            totalRecords = totalRecords + 1
                        End If
                    End If

                Loop

            End If

            rdr.Close()
            olecmdSHtoSI.Dispose()

            ' Any counted error switches both the final log entry and the on-screen message to the
            ' error wording, which points the user to the log file.
            If erroredRecords > 0 Then
                WriteLog("Finished loading Sales Receipts To Sage with " & erroredRecords.ToString & " errors.", "Yes", "SalesReceipts", "ERROR", "", "")
                txtMessage.Text = "Finished loading Sales Receipts To Sage with " & erroredRecords.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Sales Receipts To Sage", "No", "SalesReceipts", "INFO", "", "")
                txtMessage.Text = "Finished loading Sales Receipts To Sage"
            End If

        Catch SDOex As SageAccountingException
            ' Reached when an exception escapes the per-row handling, which ends the run part-way,
            ' so the message cannot report an error count.
            WriteLog("Finished loading Sales Receipts To Sage with errors" & SDOex.Message, "Yes", "SalesReceipts", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Receipts To Sage with errors "
        Catch ex As Exception
            WriteLog("Finished loading Sales Receipts To Sage with errors, .Net Error: " & ex.Message, "Yes", "SalesReceipts", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Receipts To Sage with errors "
        End Try

        ' Two collect-and-wait passes let objects freed by finalizers in the first pass be
        ' reclaimed in the second, after the run's Sage and OleDb objects go out of use.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

#End Region

#Region "Sales Payments"
    ''' <summary>
    ''' Mirrors the receipt upload row for row, with the same validation, counters, progress refresh
    ''' and failure handling. It posts SalesBankPaymentInstrument objects and logs under
    ''' SalesPayments. The allocation sides are swapped: the posted payment is found among the debit
    ''' entries by its reference, and the invoice among the credit entries by the padded invoice
    ''' number.
    ''' </summary>
    Public Sub UploadSalesPaymentsToSage()
        Dim blnData As Boolean = False

        Dim invoiceNumber As String
        Dim reference As String
        Dim secondreference As String
        Dim customerAccount As String
        Dim bankCode As String
        Dim datein As DateTime
        Dim value As Double

        Dim invcurrent As SalesBankPaymentInstrument
        Dim customercurrent As Customer

        Try
            WriteLog("Starting Loading Sales Payments To Sage", "No", "SalesPayments", "INFO", "", "")

            Dim erroredRecords As Integer = 0
            Dim savedRecords As Integer = 0
            Dim totalRecords As Integer = 0
            ' ExcelSPHeaderConnection supplies the command, whose rows are read by the same column
            ' names as the receipts: InvoiceRef, AccountRef, BankCode, Reference, SecondRef, Date
            ' and Value.
            Dim olecmdPHtoSI As OleDbCommand = ExcelSPHeaderConnection()
            Dim rdr As OleDbDataReader = olecmdPHtoSI.ExecuteReader

            If rdr.HasRows = True Then
                Do While rdr.Read()

                    blnData = True

                    If rdr.Item("InvoiceRef") Is DBNull.Value Or rdr.Item("InvoiceRef").ToString = "" Then
                        invoiceNumber = ""
                    Else
                        invoiceNumber = Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("InvoiceRef")), 30)
                    End If

                    If rdr.Item("AccountRef") Is DBNull.Value Then
                        blnData = False
                    End If

                    If rdr.Item("BankCode") Is DBNull.Value Or rdr.Item("BankCode").ToString = "" Then
                        blnData = False
                    End If

                    If Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("Reference")), 30) Is DBNull.Value Then
                        reference = ""
                    Else
                        reference = Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("Reference")), 30)
                    End If

                    If Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("SecondRef")), 30) Is DBNull.Value Then
                        secondreference = ""
                    Else
                        secondreference = Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("SecondRef")), 30)
                    End If

                    If rdr.Item("Date") Is DBNull.Value Then
                        datein = Clock.Today
                    Else
                        datein = rdr.Item("Date")
                    End If

                    ' As with receipts, a blank or non-numeric Value cell fails this row only.
                    If IsNumeric(rdr.Item("Value")) Then
                        value = rdr.Item("Value")
                    ElseIf blnData = True Then
                        ' As with receipts, this is logged only for rows not already rejected for
                        ' a missing account or bank.
                        WriteLog("Sales Payment " & rdr.Item("AccountRef") & " " & reference & " save failed - Value is not a number", "Yes", "SalesPayments", "ERROR", reference, "")
                        erroredRecords = erroredRecords + 1
                        blnData = False
                    End If

                    If blnData = True Then
                        customerAccount = rdr.Item("AccountRef")
                        bankCode = Microsoft.VisualBasic.Left(Convert.ToString(rdr.Item("BankCode")), 30)

                        invcurrent = SalesBankPaymentInstrumentFactory.Factory.CreateNew
                        Dim cshbkmod As CashBookModule = CashBookModuleFactory.Factory.Fetch()

                        ' A disabled cash book module drops the row silently here too, leaving
                        ' every counter unchanged.
                        If cshbkmod.Enabled = True Then

                            Dim bnk As Banks
                            bnk = BanksFactory.Factory.CreateNew

                            bnk.Query.Filters.Add(New Sage.ObjectStore.Filter("Name", bankCode))
                            bnk.Find()
                            invcurrent.Bank = bnk.First
                            invcurrent.SuppressExceedsCreditLimitException = True
                            invcurrent.NoTransactionsWarningProcessed = True
                            customercurrent = CustomerFactory.Factory.Fetch(customerAccount)
                            If Not customercurrent Is Nothing Then
                                ' A payment whose account matches no customer keeps Customer
                                ' unset, and the allocation below then receives Nothing as its
                                ' customer.
                                invcurrent.Customer = customercurrent
                            End If

                            invcurrent.InstrumentDate = datein
                            invcurrent.InstrumentNo = reference
                            invcurrent.SecondReferenceNo = secondreference
                            invcurrent.NetValue = value

                            WriteLog("Post Sales Payment started", "No", "SalesPayments", "INFO", "", "")

                            Try
                                invcurrent.Update()

                                WriteLog("Sales Payment " & customerAccount & " " & reference & " saved ", "No", "SalesPayments", "INFO", reference, "")
                                Dim strPostRef As String
                                strPostRef = invcurrent.PostingReference.ToString

                                If Not invoiceNumber = "" Then
                                    WriteLog("Sales Payment " & customerAccount & " " & reference & " - Invoice no " & invoiceNumber & " provided - allocation started... ", "No", "SalesPayments", "INFO", reference, "")
                                    Try
                                        salesAllocationAdjustment = SalesAllocationAdjustmentFactory.Factory.CreateNew
                                        AddHandler salesAllocationAdjustment.Warnings, AddressOf SalesAllocationsAdjustment_Warnings

                                        salesAllocationAdjustment.Customer = customercurrent
                                        salesAllocationAdjustment.AllocationDate = datein

                                        ' The padded invoice filter is built here but applied to
                                        ' the credit entries below, not to the debit entries.
                                        Dim filter As New Sage.ObjectStore.Filter("InstrumentNo", invoiceNumber.PadLeft(10, "0"c))
                                        ' The debit side here is the payment itself, matched by
                                        ' the reference written to InstrumentNo above, and it is
                                        ' given the full value.
                                        salesAllocationAdjustment.DebitEntries.Query.Filters.Add(New Sage.ObjectStore.Filter("InstrumentNo", reference))
                                        salesAllocationAdjustment.DebitEntries.Find()
                                        salesAllocationAdjustment.ResetDebitAllocationHandler(salesAllocationAdjustment.SalesDebitEntries)

                                        salesAllocationAdjustment.DebitEntries.First.AllocateThisTime = value

                                        ' The credit side is the invoice, matched by its number
                                        ' padded to ten characters, and it takes the same value so
                                        ' that the two sides are equal.
                                        salesAllocationAdjustment.CreditEntries.Query.Filters.Add(filter)
                                        salesAllocationAdjustment.CreditEntries.Find()
                                        salesAllocationAdjustment.ResetCreditAllocationHandler(salesAllocationAdjustment.SalesCreditEntries)

                                        salesAllocationAdjustment.CreditEntries.First.AllocateThisTime = value

                                        salesAllocationAdjustment.Validate()

                                        salesAllocationAdjustment.Allocate()

                                        WriteLog("Sales Payment " & customerAccount & " " & reference & " Allocation committed for invoice " & invoiceNumber, "No", "SalesPayments", "SUCCESS", reference, "")
                                    Catch ex As Exception
                                        ' As with receipts, an allocation failure is logged but
                                        ' not added to erroredRecords.
                                        WriteLog("Sales Payment " & customerAccount & " " & reference & " Allocation failed for invoice " & invoiceNumber, "Yes", "SalesPayments", "ERROR", reference, "")
                                    Finally
                                        RemoveHandler salesAllocationAdjustment.Warnings, AddressOf SalesAllocationsAdjustment_Warnings
                                    End Try

                                Else
                                    WriteLog("Sales Payment " & customerAccount & " " & reference & " no Invoice provided - no allocation possible ", "Yes", "SalesPayments", "INFO", reference, "")
                                End If

                            Catch SDOex As SageAccountingException
                                WriteLog("Sales Payment " & customerAccount & " " & reference & " save failed " & SDOex.Message, "Yes", "SalesPayments", "ERROR", reference, "")

                                txtMessage.Text = "Sales Payment " & customerAccount & " " & reference & " save failed"
                                erroredRecords = erroredRecords + 1
                            Catch ex As Exception
                                WriteLog("Sales Payment " & customerAccount & " " & reference & " save failed" & ex.Message, "Yes", "SalesPayments", "ERROR", reference, "")

                                txtMessage.Text = "Sales Payment " & customerAccount & " " & reference & " save failed"
                                erroredRecords = erroredRecords + 1
                            End Try

                            savedRecords = savedRecords + 1

                            ' The same progress rule as for receipts: a refresh every ten
                            ' processed rows, showing totalRecords before its increment.
                            If savedRecords = 10 Then
                                txtMessage.Text = "Uploaded " & totalRecords.ToString & " Sales Payments To Sage"
                                System.Windows.Forms.Application.DoEvents()
                                savedRecords = 0
                            End If

                            totalRecords = totalRecords + 1
                        End If
                    End If

                Loop

            End If

            rdr.Close()
            olecmdPHtoSI.Dispose()

            If erroredRecords > 0 Then
                WriteLog("Finished loading Sales Payments To Sage with " & erroredRecords.ToString & " errors.", "Yes", "SalesPayments", "ERROR", "", "")
                txtMessage.Text = "Finished loading Sales Payments To Sage with " & erroredRecords.ToString & " errors. Check log file."
            Else
                WriteLog("Finished loading Sales Payments To Sage", "No", "SalesPayments", "INFO", "", "")
                txtMessage.Text = "Finished loading Sales Payments To Sage"
            End If

        Catch SDOex As SageAccountingException
            WriteLog("Finished loading Sales Payments To Sage with errors" & SDOex.Message, "Yes", "SalesPayments", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Payments To Sage with errors "
        Catch ex As Exception
            WriteLog("Finished loading Sales Payments To Sage with errors, .Net Error: " & ex.Message, "Yes", "SalesPayments", "ERROR", "", "")
            txtMessage.Text = "Finished loading Sales Payments To Sage with errors "
        End Try

        ' The same two-pass collection as the receipt upload, run whether the loop finished or was
        ' ended by an exception.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
#End Region

#Region "General Functions"

    ''' <summary>
    ''' Handles warnings raised by the shared salesAllocationAdjustment while the upload methods
    ''' keep it attached. Only a warning carrying a SageAccountingException is acted on:
    ''' Ex10279Exception makes the helper reduce credit allocations, and Ex10280Exception generates
    ''' a discount instrument. Other warnings pass without action. The empty Catch swallows any
    ''' exception thrown here, so a failure inside the handler never reaches the Validate or
    ''' Allocate call that raised the warning.
    ''' </summary>
    Private Sub SalesAllocationsAdjustment_Warnings(sender As Object, args As Sage.Common.DataAccess.WarningArgs)
        Try
            If TypeOf args.ExceptionFailureIndicator.FailureException Is SageAccountingException Then
                Dim sageException As SageAccountingException = CType(args.ExceptionFailureIndicator.FailureException, SageAccountingException)
                If TypeOf sageException Is Ex10279Exception Then
                    Me.salesAllocationAdjustment.TradingAllocationAdjustmentHelper.ReduceCreditAllocations()
                ElseIf TypeOf sageException Is Ex10280Exception Then
                    ' Discount Instrument is going to be generated
                    Me.salesAllocationAdjustment.GenerateDiscountInstrument()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

    Public Sub UploadPurchasePaymentsToSage()
    End Sub

End Class
