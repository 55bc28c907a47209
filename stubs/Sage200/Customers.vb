' Stand-in for the Sage 200 API (Sage.Accounting.SalesLedger customers, Sage.Accounting.PurchaseLedger suppliers):
' the trading accounts. Update keeps a new account in the active company; a missing or duplicate reference, a missing
' name or an unknown default nominal code is refused.
Imports Sage.ObjectStore
Imports Sage.Accounting.Exceptions

Namespace Sage.Accounting

    Public Enum TraderPaymentDueFromEnum
        pdfTransactionDate
        Fixed
    End Enum

    ''' <summary>An account's trading terms: currency and credit limit.</summary>
    Partial Public Class TraderAccount
        Public Property Currency As SystemManager.FinancialCurrency
        Public Property CreditLimit As Decimal
    End Class

    Partial Public Class TraderAddress
        Public Property AddressLine1 As String = ""
        Public Property AddressLine2 As String = ""
        Public Property AddressLine3 As String = ""
        Public Property AddressLine4 As String = ""
    End Class

    ''' <summary>What customers and suppliers share: their details, how they are read from the data file and checked on Update.</summary>
    Public MustInherit Class Trader
        Inherits PersistentObject

        Public Property Reference As String
        Public Property Name As String
        Public Property ShortName As String
        Public ReadOnly Property MainAddress As New TraderAddress
        Public Property MainTelephoneSubscriberNumber As String
        Public Property MainFaxSubscriberNumber As String
        Public Property DefaultNominalAccountNumber As String
        Public Property CountryCode As SystemManager.CountryCode
        Public Property PaymentTermsBasis As TraderPaymentDueFromEnum
        Public Property PaymentTermsDays As Integer
        Public Property OnHold As Boolean

        ''' <summary>The company's standard tax code (the first one in the data file).</summary>
        Public ReadOnly Property DefaultTaxCode As TaxModule.TaxCode
            Get
                Return RecordStore.Active.All(Of TaxModule.TaxCode)().FirstOrDefault()
            End Get
        End Property

        Protected MustOverride Function Account() As TraderAccount

        Protected Friend Overrides Function KeyText() As String
            Return Reference
        End Function

        Protected Friend Overrides Sub LoadFrom(ByVal element As XElement, ByVal store As RecordStore)
            Account.Currency = store.All(Of SystemManager.FinancialCurrency)().FirstOrDefault(Function(c) c.IsBaseCurrency)
            If element.@CreditLimit IsNot Nothing Then Account.CreditLimit = Decimal.Parse(element.@CreditLimit, Globalization.CultureInfo.InvariantCulture)
            If element.@Country IsNot Nothing Then CountryCode = store.All(Of SystemManager.CountryCode)().FirstOrDefault(Function(c) c.Code = element.@Country)
        End Sub

        Public Overrides Sub Validate()
            Dim kind As String = [GetType]().Name
            If String.IsNullOrWhiteSpace(Reference) Then Throw New SageAccountingException(kind & " account reference is required")
            If RecordStore.Active.All(Of Trader)().Any(Function(r) r IsNot Me AndAlso r.GetType() Is [GetType]() AndAlso String.Equals(r.Reference, Reference, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SageAccountingException(kind & " account " & Reference & " already exists")
            End If
            If String.IsNullOrWhiteSpace(Name) Then Throw New SageAccountingException(kind & " account " & Reference & " has no name")
            If Not String.IsNullOrEmpty(DefaultNominalAccountNumber) AndAlso Not RecordStore.Active.All(Of NominalLedger.NominalCode)().Any(Function(n) String.Equals(n.Reference, DefaultNominalAccountNumber, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SageAccountingException("Nominal code " & DefaultNominalAccountNumber & " does not exist")
            End If
        End Sub
    End Class

End Namespace

Namespace Sage.Accounting.SalesLedger

    Partial Public Class Customer
        Inherits Trader

        Public ReadOnly Property CustomerAccount As New TraderAccount

        Protected Overrides Function Account() As TraderAccount
            Return CustomerAccount
        End Function
    End Class

    Partial Public Class Customers
        Inherits PersistentObjectCollection(Of Customer)
    End Class

    Partial Public Class CustomerFactory
        Inherits PersistentObjectFactory(Of Customer)
        Public Shared ReadOnly Factory As New CustomerFactory
    End Class

    Partial Public Class CustomersFactory
        Public Shared ReadOnly Factory As New CustomersFactory

        Public Function CreateNew() As Customers
            Return New Customers
        End Function
    End Class

End Namespace

Namespace Sage.Accounting.PurchaseLedger

    Partial Public Class Supplier
        Inherits Trader

        Public ReadOnly Property SupplierAccount As New TraderAccount

        Protected Overrides Function Account() As TraderAccount
            Return SupplierAccount
        End Function
    End Class

    Partial Public Class Suppliers
        Inherits PersistentObjectCollection(Of Supplier)
    End Class

    Partial Public Class SupplierFactory
        Inherits PersistentObjectFactory(Of Supplier)
        Public Shared ReadOnly Factory As New SupplierFactory
    End Class

    Partial Public Class SuppliersFactory
        Public Shared ReadOnly Factory As New SuppliersFactory

        Public Function CreateNew() As Suppliers
            Return New Suppliers
        End Function
    End Class

End Namespace
