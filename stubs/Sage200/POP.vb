' Stand-in for the Sage 200 API (Sage.Accounting.POP): purchase orders, their stock item lines and delivery address,
' and the POP settings. Update keeps an order in the active company, Cancel removes it; an order without a known
' supplier, lines without an item, warehouse, quantity or tax code, and confirming an order with no lines are refused.
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions

Namespace Sage.Accounting

    Partial Public Class PersistentPOPDocDelAddress
        Inherits PersistentObject

        Public Property PostalName As String = ""
        Public Property AddressLine1 As String = ""
        Public Property AddressLine2 As String = ""
        Public Property AddressLine3 As String = ""
        Public Property AddressLine4 As String = ""
        Public Property PostCode As String = ""
        Public Property Country As String = ""
        Public Property CountryCode As SystemManager.CountryCode
        Public Property TaxCode As TaxModule.TaxCode
    End Class

End Namespace

Namespace Sage.Accounting.POP

    ''' <summary>The POP settings; the data file may hold one POPSetting element, else numbers are generated.</summary>
    Partial Public Class POPSetting
        Inherits PersistentObject

        Public Property AutoGenOrderReturnNos As Boolean = True
        Public Property RecordCancelledOrdLines As Boolean
    End Class

    Partial Public Class POPLedger
        Inherits PersistentObject

        Public ReadOnly Property Setting As POPSetting = If(RecordStore.Active.All(Of POPSetting)().FirstOrDefault(), New POPSetting)

        Public Shared Function CreateNew() As POPLedger
            Return New POPLedger
        End Function
    End Class

    Partial Public Class POPOrder
        Inherits PersistentObject

        Private Shared mLastNumber As Integer

        Public Property Supplier As PurchaseLedger.Supplier
        Public Property DocumentNo As String = ""
        Public Property DocumentDate As Date = Date.Today
        Public Property RequestedDeliveryDate As Date = Date.Today
        Public Property SupplierDocumentNo As String = ""
        Public ReadOnly Property POPDocDelAddress As New PersistentPOPDocDelAddress
        Public ReadOnly Property Lines As New POPOrderReturnLines
        ''' <summary>True once Post has run.</summary>
        Public ReadOnly Property Posted As Boolean

        Protected Friend Overrides Function KeyText() As String
            Return DocumentNo
        End Function

        Public Overrides Sub Validate()
            If Supplier Is Nothing Then Throw New SageAccountingException("Purchase order " & DocumentNo & " has no valid supplier")
            ' In this stub the number comes from a counter that starts again at one each run and
            ' does not look at numbers already held, so a clash surfaces only as the duplicate
            ' error below, unlike Sage 200, which takes the next number from the company's own
            ' number series.
            If DocumentNo = "" AndAlso POPLedger.CreateNew().Setting.AutoGenOrderReturnNos Then
                mLastNumber += 1
                DocumentNo = mLastNumber.ToString("0000000000")
            End If
            If DocumentNo = "" Then Throw New SageAccountingException("Purchase order has no document number")
            If RecordStore.Active.All(Of POPOrder)().Any(Function(o) o IsNot Me AndAlso o.DocumentNo = DocumentNo) Then
                Throw New SageAccountingException("Purchase order " & DocumentNo & " already exists")
            End If
        End Sub

        Public Sub Confirm()
            If Lines.IsEmpty Then Throw New SageAccountingException("Purchase order " & DocumentNo & " has no lines")
        End Sub

        Public Sub Post()
            Confirm()
            Update()
            _Posted = True
        End Sub

        ''' <summary>Removes the order from the company.</summary>
        Public Sub Cancel(ByVal unallocateBanking As Boolean)
            Delete()
        End Sub
    End Class

    Partial Public Class POPOrderReturnLines
        Inherits PersistentObjectCollection(Of POPStandardItemLine)

        Public Sub New()
            MyBase.New(True)
        End Sub
    End Class

    Partial Public Class POPStandardItemLine
        Inherits PersistentObject

        Private mItem As Stock.StockItem

        Public Property POPOrderReturn As POPOrder
        Public Property NominalSpecification As Common.NominalSpecification
        Public Property WarehouseItem As Stock.WarehouseItem
        Public Property LineQuantity As Decimal
        Public Property UnitBuyingPrice As Decimal
        Public Property UnitDiscountValue As Decimal
        Public Property TaxCode As TaxModule.TaxCode
        Public Property AnalysisCode1 As String = ""
        Public Property AnalysisCode2 As String = ""
        Public Property AnalysisCode3 As String = ""
        Public Property AnalysisCode4 As String = ""
        Public Property AnalysisCode5 As String = ""
        Public Property AnalysisCode6 As String = ""
        Public Property AnalysisCode7 As String = ""
        Public Property AnalysisCode8 As String = ""
        Public Property AnalysisCode9 As String = ""
        Public Property AnalysisCode10 As String = ""
        Public Property AnalysisCode11 As String = ""
        Public Property AnalysisCode12 As String = ""
        Public Property AnalysisCode13 As String = ""
        Public Property AnalysisCode14 As String = ""
        Public Property AnalysisCode15 As String = ""
        Public Property AnalysisCode16 As String = ""
        Public Property AnalysisCode17 As String = ""
        Public Property AnalysisCode18 As String = ""
        Public Property AnalysisCode19 As String = ""
        Public Property AnalysisCode20 As String = ""

        ''' <summary>The stock item; setting it takes the item's buying price as the line's price.</summary>
        Public Property Item As Stock.StockItem
            Get
                Return mItem
            End Get
            Set(ByVal value As Stock.StockItem)
                mItem = value
                If value IsNot Nothing Then UnitBuyingPrice = value.AverageBuyingPrice
            End Set
        End Property

        ''' <summary>Checks the line; it is kept with its order.</summary>
        Public Sub Post(ByVal recordCancelledLines As Boolean)
            Dim name As String = If(mItem Is Nothing, "", mItem.Code)
            If mItem Is Nothing Then Throw New SageAccountingException("The order line has no stock item")
            If WarehouseItem Is Nothing OrElse WarehouseItem.Item IsNot mItem Then Throw New SageAccountingException("Stock item " & name & " is not held in the line's warehouse")
            If LineQuantity <= 0 Then Throw New SageAccountingException("The line for " & name & " has no quantity")
            If TaxCode Is Nothing Then Throw New SageAccountingException("The line for " & name & " has no valid tax code")
            If POPOrderReturn Is Nothing OrElse Not POPOrderReturn.Lines.Items().Contains(Me) Then Throw New SageAccountingException("The line for " & name & " is not on an order")
        End Sub
    End Class

End Namespace
