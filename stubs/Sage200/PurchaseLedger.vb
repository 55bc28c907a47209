' Stand-in for the Sage 200 API (Sage.Accounting.PurchaseLedger): the purchase module's pending batches of supplier
' invoices and credit notes. Commit posts a batch's instruments into the active company (see TradeLedger.vb).
Imports Sage.ObjectStore
Imports Sage.Accounting.TradeLedger

Namespace Sage.Accounting.PurchaseLedger

    Partial Public Class PurchaseModule
        Inherits PersistentObject

        Public ReadOnly Property Batches As New PendingPurchaseUnspecifiedBatchEntries
    End Class

    Partial Public Class PurchaseModuleFactory
        Public Shared ReadOnly Factory As New PurchaseModuleFactory

        ''' <summary>
        ''' Each call returns a new object rather than the company's one stored module, as Sage 200
        ''' would; its Batches still read the active company's store.
        ''' </summary>
        Public Function Fetch() As PurchaseModule
            Return New PurchaseModule
        End Function
    End Class

    ''' <summary>The company's pending purchase batches.</summary>
    Partial Public Class PendingPurchaseUnspecifiedBatchEntries
        Inherits PersistentObjectCollection(Of PendingPurchaseUnspecifiedBatchEntry)
    End Class

    Partial Public Class PendingPurchaseUnspecifiedBatchEntry
        Inherits TradingBatch

        Protected Overrides Function NewEntry(ByVal credit As Boolean) As TradingBatchEntry
            If credit Then Return New PendingPurchaseCreditNoteBatchEntry
            Return New PendingPurchaseInvoiceBatchEntry
        End Function
    End Class

    Public MustInherit Class PendingPurchaseBatchEntry
        Inherits TradingBatchEntry

        Public ReadOnly Property PurchaseBatchItems As List(Of TradingBatchItem)
            Get
                Return BatchItems
            End Get
        End Property
    End Class

    Partial Public Class PendingPurchaseInvoiceBatchEntry
        Inherits PendingPurchaseBatchEntry

        Public Function CreateBatchItem() As PendingPurchaseInvoiceBatchItem
            Return New PendingPurchaseInvoiceBatchItem
        End Function
    End Class

    Partial Public Class PendingPurchaseCreditNoteBatchEntry
        Inherits PendingPurchaseBatchEntry

        Public Function CreateBatchItem() As PendingPurchaseCreditNoteBatchItem
            Return New PendingPurchaseCreditNoteBatchItem
        End Function
    End Class

    Partial Public Class PendingPurchaseInvoiceBatchItem
        Inherits TradingBatchItem

        Public ReadOnly Property Instrument As New PurchaseInvoiceInstrument

        Protected Friend Overrides ReadOnly Property Posting As InvoiceCreditInstrument
            Get
                Return Instrument
            End Get
        End Property
    End Class

    Partial Public Class PendingPurchaseCreditNoteBatchItem
        Inherits TradingBatchItem

        Public ReadOnly Property Instrument As New PurchaseCreditNoteInstrument

        Protected Friend Overrides ReadOnly Property Posting As InvoiceCreditInstrument
            Get
                Return Instrument
            End Get
        End Property
    End Class

    Partial Public Class PurchaseInvoiceInstrument
        Inherits InvoiceCreditInstrument

        Public Property Supplier As Supplier

        Protected Friend Overrides Function Account() As PersistentObject
            Return Supplier
        End Function
    End Class

    Partial Public Class PurchaseCreditNoteInstrument
        Inherits InvoiceCreditInstrument

        Public Property Supplier As Supplier

        Protected Friend Overrides Function Account() As PersistentObject
            Return Supplier
        End Function
    End Class

End Namespace
