' Stand-in for the Sage 200 API (Sage.Accounting.TradeLedger and the trading enums of Sage.Accounting): what sales and
' purchase invoices, credits, receipts and payments share: their analysis lines, pending batches and allocations.
' A batch's Commit posts its instruments into the active company; an instrument without its account, a tax code or a
' nominal code on every analysis line, or whose nominal analysis does not add up to its net value, is refused.
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions

Namespace Sage.Accounting

    Public Enum TradingAccountEntryTypeEnum
        EnumTradingAccountEntryTypeInvoice
        TradingAccountEntryTypeCreditNote
        FinancialSalesInvoice
        PendingPurchaseCreditNoteBatch
    End Enum

    Public Enum AuthorisationTypeEnum
        NotAuthorised = 0
        Authorised = 1
    End Enum

End Namespace

Namespace Sage.Accounting.TradeLedger

    ''' <summary>A posted (or to be posted) transaction on a customer or supplier account.</summary>
    Public Class TradingInstrument
        Inherits PersistentObject

        Private Shared mLastPostingReference As Long
        Private mPostingReference As Long

        Public Property InstrumentNo As String = ""
        Public Property SecondReferenceNo As String = ""
        Public Property InstrumentDate As Date = Date.Today
        Public Property NetValue As Decimal
        Public Property TaxValue As Decimal
        Public Property SuppressExceedsCreditLimitException As Boolean
        Public ReadOnly Property PostingReference As Long
            Get
                Return mPostingReference
            End Get
        End Property
        ''' <summary>The amount to allocate in the allocation being made; added to AllocatedValue by Allocate.</summary>
        Public Property AllocateThisTime As Decimal
        Public Property AllocatedValue As Decimal

        ''' <summary>The customer or supplier of the instrument.</summary>
        Protected Friend Overridable Function Account() As PersistentObject
            Return Nothing
        End Function

        ''' <summary>True for what the account owes (invoices, payments to it), False for credits and receipts.</summary>
        Protected Friend Overridable Function IsDebit() As Boolean
            Return True
        End Function

        Friend Function Outstanding() As Decimal
            Return NetValue + TaxValue - AllocatedValue
        End Function

        Public Overrides Sub Validate()
            If Account() Is Nothing Then Throw New SageAccountingException(Me.GetType().Name & " " & InstrumentNo & ": the account does not exist")
        End Sub

        ''' <summary>Checks the instrument, gives it its posting reference and keeps it in the company.</summary>
        Public Overrides Sub Update()
            Validate()
            If mPostingReference = 0 Then
                mLastPostingReference += 1
                mPostingReference = mLastPostingReference
            End If
            MyBase.Update()
        End Sub

        Protected Friend Overrides Function KeyText() As String
            Return InstrumentNo
        End Function
    End Class

    ''' <summary>An invoice or credit note with its tax and nominal analysis.</summary>
    Public Class InvoiceCreditInstrument
        Inherits TradingInstrument

        Public Property SuppressZeroGoodsTaxException As Boolean
        Public Property DueDate As Date
        Public Property Authorised As AuthorisationTypeEnum
        Public ReadOnly Property TaxAnalysisItems As New TaxAnalysisItems
        Public ReadOnly Property NominalAnalysisItems As New NominalAnalysisItems

        Public Overrides Sub Validate()
            MyBase.Validate()
            For Each tax As TaxAnalysisItem In TaxAnalysisItems
                If tax.TaxCode Is Nothing Then Throw New SageAccountingException(InstrumentNo & ": a tax analysis line has no valid tax code")
            Next
            For Each nominal As NominalAnalysisItem In NominalAnalysisItems
                If nominal.NominalSpecification Is Nothing Then Throw New SageAccountingException(InstrumentNo & ": a nominal analysis line has no valid nominal code")
            Next
            Dim analysed As Decimal = NominalAnalysisItems.Items().Sum(Function(n) n.Amount)
            If Math.Round(analysed, 2) <> Math.Round(NetValue, 2) Then
                Throw New SageAccountingException(InstrumentNo & ": the nominal analysis (" & analysed.ToString() & ") does not match the net value (" & NetValue.ToString() & ")")
            End If
        End Sub
    End Class

    Partial Public Class TaxAnalysisItem
        Inherits PersistentObject

        Public Property TaxCode As TaxModule.TaxCode
        Public Property Goods As Decimal
        Public Property TaxAmount As Decimal
    End Class

    ''' <summary>An instrument's tax analysis; a new instrument holds one empty line.</summary>
    Partial Public Class TaxAnalysisItems
        Inherits PersistentObjectCollection(Of TaxAnalysisItem)

        Public Sub New()
            MyBase.New(True)
            AddNew()
        End Sub
    End Class

    Partial Public Class NominalAnalysisItem
        Inherits PersistentObject

        Public Property NominalSpecification As Common.NominalSpecification
        Public Property Narrative As String = ""
        Public Property Amount As Decimal
    End Class

    ''' <summary>An instrument's nominal analysis; a new instrument holds one empty line.</summary>
    Partial Public Class NominalAnalysisItems
        Inherits PersistentObjectCollection(Of NominalAnalysisItem)

        Public Sub New()
            MyBase.New(True)
            AddNew()
        End Sub
    End Class

    ''' <summary>A pending batch: its header, and the entry that holds its items until Commit posts them.</summary>
    Public MustInherit Class TradingBatch
        Inherits PersistentObject

        Private mEntry As TradingBatchEntry

        Public Property BatchTitle As String
        Public Property BatchType As TradingAccountEntryTypeEnum
        Public Property ExpectedBatchItemCount As Integer
        Public Property ExpectedBatchTotal As Decimal
        Public Property CreationDate As Date
        Public Property BatchUserName As String
        Public Property UserNumber As Integer

        Protected MustOverride Function NewEntry(ByVal credit As Boolean) As TradingBatchEntry

        ''' <summary>The entry for the batch's type: a credit note entry for credit batches, else an invoice entry.</summary>
        Public ReadOnly Property SpecifiedEntry As TradingBatchEntry
            Get
                If mEntry Is Nothing Then
                    mEntry = NewEntry(BatchType = TradingAccountEntryTypeEnum.TradingAccountEntryTypeCreditNote OrElse BatchType = TradingAccountEntryTypeEnum.PendingPurchaseCreditNoteBatch)
                End If
                Return mEntry
            End Get
        End Property

        ''' <summary>Posts every item added to the entry; nothing is posted if one is refused.</summary>
        Public Sub Commit()
            Dim items As List(Of TradingBatchItem) = If(mEntry Is Nothing, New List(Of TradingBatchItem), mEntry.BatchItems)
            If items.Count = 0 Then Throw New SageAccountingException("Batch " & BatchTitle & " has no items to post")
            For Each item As TradingBatchItem In items
                item.Posting.Validate()
            Next
            For Each item As TradingBatchItem In items
                item.Posting.Update()
                item.Delete()
            Next
            If mEntry IsNot Nothing Then mEntry.Delete()
            Delete()
        End Sub
    End Class

    Public MustInherit Class TradingBatchEntry
        Inherits PersistentObject

        Protected Friend ReadOnly BatchItems As New List(Of TradingBatchItem)
    End Class

    Public MustInherit Class TradingBatchItem
        Inherits PersistentObject

        Protected Friend MustOverride ReadOnly Property Posting As InvoiceCreditInstrument

        ''' <summary>The item is kept with its entry; it is posted by the batch's Commit.</summary>
        Public Sub SaveItem()
        End Sub
    End Class

    ''' <summary>Balances an allocation whose credit side exceeds its debit side.</summary>
    Public Class TradingAllocationAdjustmentHelper
        Private ReadOnly mCredits As Func(Of IEnumerable(Of TradingInstrument))
        Private ReadOnly mDebits As Func(Of IEnumerable(Of TradingInstrument))

        Friend Sub New(ByVal debits As Func(Of IEnumerable(Of TradingInstrument)), ByVal credits As Func(Of IEnumerable(Of TradingInstrument)))
            mDebits = debits
            mCredits = credits
        End Sub

        Public Sub ReduceCreditAllocations()
            Dim excess As Decimal = mCredits().Sum(Function(c) c.AllocateThisTime) - mDebits().Sum(Function(d) d.AllocateThisTime)
            For Each credit As TradingInstrument In mCredits().Reverse()
                If excess <= 0 Then Exit For
                Dim cut As Decimal = Math.Min(excess, credit.AllocateThisTime)
                credit.AllocateThisTime -= cut
                excess -= cut
            Next
        End Sub
    End Class

End Namespace
