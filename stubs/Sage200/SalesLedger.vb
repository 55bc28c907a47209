' Stand-in for the Sage 200 API (Sage.Accounting.SalesLedger): sales invoice and credit note batches, bank receipts and
' payments, and allocations. Commit and Update post into the active company; an unknown customer or bank is refused.
Imports Sage.ObjectStore
Imports Sage.Accounting.TradeLedger
Imports Sage.Accounting.Exceptions
Imports Sage.Common.DataAccess

Namespace Sage.Common

    Public NotInheritable Class Clock
        Public Shared ReadOnly Property Today As Date
            Get
                Return Date.Today
            End Get
        End Property
    End Class

End Namespace

Namespace Sage.Accounting.SalesLedger

    ''' <summary>The company's pending sales batches.</summary>
    Partial Public Class PendingSalesUnspecifiedBatchEntries
        Inherits PersistentObjectCollection(Of PendingSalesUnspecifiedBatchEntry)
    End Class

    Partial Public Class PendingSalesUnspecifiedBatchEntriesFactory
        Public Shared ReadOnly Factory As New PendingSalesUnspecifiedBatchEntriesFactory

        Public Function FetchAllBatches() As PendingSalesUnspecifiedBatchEntries
            Return New PendingSalesUnspecifiedBatchEntries
        End Function
    End Class

    Partial Public Class PendingSalesUnspecifiedBatchEntry
        Inherits TradingBatch

        Protected Overrides Function NewEntry(ByVal credit As Boolean) As TradingBatchEntry
            If credit Then Return New PendingSalesCreditNoteBatchEntry
            Return New PendingSalesInvoiceBatchEntry
        End Function
    End Class

    Public MustInherit Class PendingSalesBatchEntry
        Inherits TradingBatchEntry

        Public ReadOnly Property SalesBatchItems As List(Of TradingBatchItem)
            Get
                Return BatchItems
            End Get
        End Property
    End Class

    Partial Public Class PendingSalesInvoiceBatchEntry
        Inherits PendingSalesBatchEntry

        Public Function CreateBatchItem() As PendingSalesInvoiceBatchItem
            Return New PendingSalesInvoiceBatchItem
        End Function
    End Class

    Partial Public Class PendingSalesCreditNoteBatchEntry
        Inherits PendingSalesBatchEntry

        Public Function CreateBatchItem() As PendingSalesCreditNoteBatchItem
            Return New PendingSalesCreditNoteBatchItem
        End Function
    End Class

    Partial Public Class PendingSalesInvoiceBatchItem
        Inherits TradingBatchItem

        Public ReadOnly Property Instrument As New SalesInvoiceInstrument

        Protected Friend Overrides ReadOnly Property Posting As InvoiceCreditInstrument
            Get
                Return Instrument
            End Get
        End Property
    End Class

    Partial Public Class PendingSalesCreditNoteBatchItem
        Inherits TradingBatchItem

        Public ReadOnly Property Instrument As New SalesCreditNoteInstrument

        Protected Friend Overrides ReadOnly Property Posting As InvoiceCreditInstrument
            Get
                Return Instrument
            End Get
        End Property
    End Class

    Partial Public Class SalesInvoiceInstrument
        Inherits InvoiceCreditInstrument

        Public Property Customer As Customer

        Protected Friend Overrides Function Account() As PersistentObject
            Return Customer
        End Function
    End Class

    Partial Public Class SalesCreditNoteInstrument
        Inherits InvoiceCreditInstrument

        Public Property Customer As Customer

        Protected Friend Overrides Function Account() As PersistentObject
            Return Customer
        End Function

        Protected Friend Overrides Function IsDebit() As Boolean
            Return False
        End Function
    End Class

    ''' <summary>Money received from (receipt) or paid to (payment) a customer through a bank account.</summary>
    Public MustInherit Class SalesBankInstrument
        Inherits TradingInstrument

        Public Property Customer As Customer
        Public Property Bank As CashBook.Bank
        Public Property NoTransactionsWarningProcessed As Boolean

        Protected Friend Overrides Function Account() As PersistentObject
            Return Customer
        End Function

        Public Overrides Sub Validate()
            MyBase.Validate()
            If Bank Is Nothing Then Throw New SageAccountingException(InstrumentNo & ": the bank account does not exist")
            If NetValue <= 0 Then Throw New SageAccountingException(InstrumentNo & ": the value must be greater than zero")
        End Sub
    End Class

    Partial Public Class SalesBankReceiptInstrument
        Inherits SalesBankInstrument

        Protected Friend Overrides Function IsDebit() As Boolean
            Return False
        End Function
    End Class

    Partial Public Class SalesBankReceiptInstrumentFactory
        Inherits PersistentObjectFactory(Of SalesBankReceiptInstrument)
        Public Shared ReadOnly Factory As New SalesBankReceiptInstrumentFactory
    End Class

    Partial Public Class SalesBankPaymentInstrument
        Inherits SalesBankInstrument
    End Class

    Partial Public Class SalesBankPaymentInstrumentFactory
        Inherits PersistentObjectFactory(Of SalesBankPaymentInstrument)
        Public Shared ReadOnly Factory As New SalesBankPaymentInstrumentFactory
    End Class

    ''' <summary>One side of an allocation: the adjustment customer's posted debits (invoices, payments) or credits.</summary>
    Partial Public Class SalesAllocationEntries
        Inherits PersistentObjectCollection(Of TradingInstrument)

        Private ReadOnly mOwner As SalesAllocationAdjustment
        Private ReadOnly mDebit As Boolean

        Friend Sub New(ByVal owner As SalesAllocationAdjustment, ByVal debit As Boolean)
            mOwner = owner
            mDebit = debit
        End Sub

        Protected Overrides Function Source() As IEnumerable(Of TradingInstrument)
            Return MyBase.Source().Where(Function(i) mOwner.Customer IsNot Nothing AndAlso i.Account() Is mOwner.Customer AndAlso i.IsDebit() = mDebit)
        End Function
    End Class

    ''' <summary>
    ''' Allocates a customer's credits against debits: Validate checks the amounts set in AllocateThisTime (raising the
    ''' Warnings event where the sides differ), Allocate adds them to each entry's allocated value.
    ''' </summary>
    Partial Public Class SalesAllocationAdjustment
        Inherits PersistentObject

        Private mDiscount As Decimal

        Public Event Warnings(ByVal sender As Object, ByVal args As WarningArgs)

        Public Property Customer As Customer
        Public Property AllocationDate As Date = Date.Today
        Public ReadOnly Property DebitEntries As SalesAllocationEntries
        Public ReadOnly Property CreditEntries As SalesAllocationEntries
        Public ReadOnly Property TradingAllocationAdjustmentHelper As TradingAllocationAdjustmentHelper

        Public Sub New()
            DebitEntries = New SalesAllocationEntries(Me, True)
            CreditEntries = New SalesAllocationEntries(Me, False)
            TradingAllocationAdjustmentHelper = New TradingAllocationAdjustmentHelper(AddressOf Debits, AddressOf Credits)
        End Sub

        Public ReadOnly Property SalesDebitEntries As SalesAllocationEntries
            Get
                Return DebitEntries
            End Get
        End Property

        Public ReadOnly Property SalesCreditEntries As SalesAllocationEntries
            Get
                Return CreditEntries
            End Get
        End Property

        Private Function Debits() As IEnumerable(Of TradingInstrument)
            Return DebitEntries.Items().Where(Function(e) e.AllocateThisTime <> 0)
        End Function

        Private Function Credits() As IEnumerable(Of TradingInstrument)
            Return CreditEntries.Items().Where(Function(e) e.AllocateThisTime <> 0)
        End Function

        ''' <summary>Clears what is set to allocate on these entries.</summary>
        Public Sub ResetDebitAllocationHandler(ByVal entries As SalesAllocationEntries)
            For Each entry As TradingInstrument In entries
                entry.AllocateThisTime = 0
            Next
        End Sub

        Public Sub ResetCreditAllocationHandler(ByVal entries As SalesAllocationEntries)
            ResetDebitAllocationHandler(entries)
        End Sub

        ''' <summary>Settles the debit side's excess over the credit side as discount.</summary>
        Public Sub GenerateDiscountInstrument()
            mDiscount = Debits().Sum(Function(d) d.AllocateThisTime) - Credits().Sum(Function(c) c.AllocateThisTime)
        End Sub

        Public Overrides Sub Validate()
            If Customer Is Nothing Then Throw New SageAccountingException("No customer to allocate for")
            If Not Debits().Any() OrElse Not Credits().Any() Then Throw New SageAccountingException("Nothing to allocate")
            For Each entry As TradingInstrument In Debits().Concat(Credits())
                If entry.AllocateThisTime > entry.Outstanding() Then Throw New SageAccountingException(entry.InstrumentNo & ": the allocation exceeds the outstanding value")
            Next
            mDiscount = 0
            Dim difference As Decimal = Debits().Sum(Function(d) d.AllocateThisTime) - Credits().Sum(Function(c) c.AllocateThisTime)
            If difference < 0 Then RaiseWarning(New Ex10279Exception)
            If difference > 0 Then RaiseWarning(New Ex10280Exception)
            If Debits().Sum(Function(d) d.AllocateThisTime) - mDiscount <> Credits().Sum(Function(c) c.AllocateThisTime) Then
                Throw New SageAccountingException("The debit and credit allocations do not balance")
            End If
        End Sub

        Private Sub RaiseWarning(ByVal warning As SageAccountingException)
            Dim args As New WarningArgs
            args.ExceptionFailureIndicator.FailureException = warning
            RaiseEvent Warnings(Me, args)
        End Sub

        Public Sub Allocate()
            Validate()
            For Each entry As TradingInstrument In Debits().Concat(Credits()).ToList()
                entry.AllocatedValue += entry.AllocateThisTime
                entry.AllocateThisTime = 0
            Next
        End Sub
    End Class

    Partial Public Class SalesAllocationAdjustmentFactory
        Inherits PersistentObjectFactory(Of SalesAllocationAdjustment)
        Public Shared ReadOnly Factory As New SalesAllocationAdjustmentFactory
    End Class

End Namespace
