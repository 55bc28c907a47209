' Stand-in for the Sage 200 API (Sage.Accounting.SOP): sales orders, returns, invoices and credits.
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions

Namespace Sage.Accounting.SOP

    Public Enum SOPOrderEntryTypeEnum
        SOPEntryTypeStandard = 0
    End Enum

    Public Enum SOPOrderFulfilmentMethodEnum
        SOPFulFilDefault = 0
    End Enum

    ''' <summary>
    ''' A sales document. Update keeps it in the company, its lines are added or posted onto it,
    ''' Confirm and Post refuse it without a customer or lines, and Cancel removes it.
    ''' </summary>
    Partial Public Class SOPOrderReturn
        Inherits PersistentObject

        Private mCustomer As Sage.Accounting.SalesLedger.Customer

        Public Property DocumentNo As String
        Public Property EntryType As SOPOrderEntryTypeEnum
        Public Property DocumentDate As Date
        Public Property RequestedDeliveryDate As Date
        Public Property PromisedDeliveryDate As Date
        Public Property DiscountOrSurchargeType As Sage.Accounting.PriceBook.DiscountOrSurchargeTypeEnum
        Public Property DocumentDiscountPercentValue As Decimal
        Public Property CustomerDocumentNo As String
        Public Property UseInvoiceAddress As Boolean = True
        Public ReadOnly Property SOPDocDelAddress As New SOPDocDelAddress
        Public ReadOnly Property Lines As New SOPOrderReturnLines

        Public Property Customer As Sage.Accounting.SalesLedger.Customer
            Get
                Return mCustomer
            End Get
            Set(ByVal value As Sage.Accounting.SalesLedger.Customer)
                If value Is Nothing Then Throw New SageAccountingException("The customer account does not exist")
                mCustomer = value
            End Set
        End Property

        Public ReadOnly Property SOPUserPermission As SOPUserPermission
            Get
                Return If(RecordStore.Active.All(Of SOPUserPermission)().FirstOrDefault(), New SOPUserPermission)
            End Get
        End Property

        Protected Friend Overrides Function KeyText() As String
            Return DocumentNo
        End Function

        ''' <summary>
        ''' A document needs a customer and a document number not used by another of its kind; one the program
        ''' leaves without a number gets the next free one.
        ''' </summary>
        Public Overrides Sub Validate()
            If mCustomer Is Nothing Then Throw New SageAccountingException("No customer has been set on the document")
            If String.IsNullOrEmpty(DocumentNo) Then DocumentNo = TemporaryDocumentNumberManager.GetNextTemporaryDocumentNumber()
            If RecordStore.Active.All(Of SOPOrderReturn)().Any(Function(d) d IsNot Me AndAlso d.GetType() Is Me.GetType() AndAlso String.Equals(d.DocumentNo, DocumentNo, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SageAccountingException("Document number " & DocumentNo & " is already in use")
            End If
        End Sub

        Public Sub Confirm(ByVal ParamArray options As Boolean())
            Validate()
            If Lines.IsEmpty Then Throw New SageAccountingException("The document " & DocumentNo & " has no lines")
            For Each line As SOPOrderReturnLine In Lines
                line.Validate()
            Next
        End Sub

        ''' <summary>Keeps the confirmed document with its lines in the company.</summary>
        Public Sub Post(ByVal ParamArray options As Boolean())
            Confirm()
            Update()
        End Sub

        Public Sub Cancel()
            Delete()
        End Sub
    End Class

    Partial Public Class SOPOrder
        Inherits SOPOrderReturn

        Public Property Warehouse As Sage.Accounting.Stock.Warehouse
    End Class

    Partial Public Class SOPReturn
        Inherits SOPOrderReturn
    End Class

    Partial Public Class SOPInvoiceOrder
        Inherits SOPOrderReturn
    End Class

    Partial Public Class SOPCreditNoteReturn
        Inherits SOPOrderReturn
    End Class

    Partial Public Class SOPOrders
        Inherits PersistentObjectCollection(Of SOPOrder)
    End Class

    Partial Public Class SOPDocDelAddress
        Public Property PostalName As String
        Public Property AddressLine1 As String
        Public Property AddressLine2 As String
        Public Property AddressLine3 As String
        Public Property AddressLine4 As String
        Public Property PostCode As String
        Public Property TelephoneNo As String
        Public Property Country As String
        Public Property CountryCode As Sage.Accounting.SystemManager.CountryCode
        Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode
    End Class

    ''' <summary>A line of a document. Post checks it and puts it on its document.</summary>
    Partial Public Class SOPOrderReturnLine
        Inherits PersistentObject

        Public Property SOPOrderReturn As SOPOrderReturn

        Public Sub Post(Optional ByVal recordCancelledLines As Boolean = True)
            If SOPOrderReturn Is Nothing Then Throw New SageAccountingException("The line belongs to no document")
            Validate()
            ' The line only joins its document's own list and is not saved to the store on its
            ' own, so it reaches the company only through the document's Update, unlike Sage 200,
            ' where posting a line writes it to the database.
            If Not SOPOrderReturn.Lines.Items().Contains(Me) Then SOPOrderReturn.Lines.Add(Me)
        End Sub
    End Class

    ''' <summary>The lines of one document, held by the document.</summary>
    Partial Public Class SOPOrderReturnLines
        Inherits PersistentObjectCollection(Of SOPOrderReturnLine)

        Public Sub New()
            MyBase.New(True)
        End Sub
    End Class

    Partial Public Class SOPStandardItemLine
        Inherits SOPOrderReturnLine

        Private mItem As Sage.Accounting.Stock.StockItem

        ''' <summary>The stock item; the line's description defaults to the item's name.</summary>
        Public Property Item As Sage.Accounting.Stock.StockItem
            Get
                Return mItem
            End Get
            Set(ByVal value As Sage.Accounting.Stock.StockItem)
                If value Is Nothing Then Throw New SageAccountingException("The stock item does not exist")
                mItem = value
                ItemDescription = value.Name
            End Set
        End Property

        Public Property WarehouseItem As Sage.Accounting.Stock.WarehouseItem
        Public Property NominalSpecification As Sage.Accounting.Common.NominalSpecification
        Public Property FulfilmentMethod As SOPOrderFulfilmentMethodEnum
        Public Property LineQuantity As Decimal
        Public Property UnitSellingPrice As Decimal
        Public Property UnitDiscountValue As Decimal
        Public Property TaxCode As Sage.Accounting.TaxModule.TaxCode
        Public Property ItemDescription As String
        Public Property PickingListComment As String
        Public Property DespatchNoteComment As String
        Public Property AnalysisCode1 As String
        Public Property AnalysisCode2 As String
        Public Property AnalysisCode3 As String
        Public Property AnalysisCode4 As String
        Public Property AnalysisCode5 As String
        Public Property AnalysisCode6 As String
        Public Property AnalysisCode7 As String
        Public Property AnalysisCode8 As String
        Public Property AnalysisCode9 As String
        Public Property AnalysisCode10 As String
        Public Property AnalysisCode11 As String
        Public Property AnalysisCode12 As String
        Public Property AnalysisCode13 As String
        Public Property AnalysisCode14 As String
        Public Property AnalysisCode15 As String
        Public Property AnalysisCode16 As String
        Public Property AnalysisCode17 As String
        Public Property AnalysisCode18 As String
        Public Property AnalysisCode19 As String
        Public Property AnalysisCode20 As String

        Public Overrides Sub Validate()
            If Item Is Nothing Then Throw New SageAccountingException("The line has no stock item")
            If WarehouseItem Is Nothing Then Throw New SageAccountingException("The line has no warehouse")
            If LineQuantity <= 0 Then Throw New SageAccountingException("The line quantity must be greater than zero")
        End Sub
    End Class

    Partial Public Class SOPAdditionalChargeLine
        Inherits SOPOrderReturnLine

        Public Property StoredCharge As SOPAdditionalCharge
        Public Property ChargeValue As Decimal

        Public Overrides Sub Validate()
            If StoredCharge Is Nothing Then Throw New SageAccountingException("The charge line has no additional charge")
        End Sub
    End Class

    ''' <summary>An additional charge set up in the company (the data file), e.g. Carriage.</summary>
    Partial Public Class SOPAdditionalCharge
        Inherits PersistentObject

        Public Property Code As String

        Protected Friend Overrides Function KeyText() As String
            Return Code
        End Function
    End Class

    Partial Public Class SOPAdditionalCharges
        Inherits PersistentObjectCollection(Of SOPAdditionalCharge)
    End Class

    ''' <summary>The company's SOP settings (the data file's SOPSetting).</summary>
    Partial Public Class SOPLedger
        Inherits PersistentObject

        Public Shared Function CreateNew() As SOPLedger
            Return New SOPLedger
        End Function

        Public ReadOnly Property Setting As SOPSetting
            Get
                Return If(RecordStore.Active.All(Of SOPSetting)().FirstOrDefault(), New SOPSetting)
            End Get
        End Property
    End Class

    Partial Public Class SOPSetting
        Inherits PersistentObject

        Public Property AutoGenOrderReturnNos As Boolean
        Public Property RecordCancelledOrdLines As Boolean
    End Class

    ''' <summary>What the user may change on SOP lines (the data file's SOPUserPermission).</summary>
    Partial Public Class SOPUserPermission
        Inherits PersistentObject

        Public Property OverrideFulfilmentMethod As Boolean = True
        Public Property OverridePricesDiscounts As Boolean = True
    End Class

    ''' <summary>Hands out document numbers not yet used by a document of the company.</summary>
    Partial Public NotInheritable Class TemporaryDocumentNumberManager
        Private Shared mLast As Long

        Public Shared Function GetNextTemporaryDocumentNumber() As String
            Dim used = RecordStore.Active.All(Of SOPOrderReturn)().Select(Function(d) d.DocumentNo).ToList()
            Do
                mLast += 1
            Loop While used.Contains(mLast.ToString("0000000000"))
            Return mLast.ToString("0000000000")
        End Function
    End Class

End Namespace
