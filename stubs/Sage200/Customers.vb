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

    ''' <summary>What customers and suppliers share when they are read from the data file and checked on Update.</summary>
    Friend Module TraderRules
        Friend Sub Load(ByVal element As XElement, ByVal store As RecordStore, ByVal account As TraderAccount, ByVal setCountry As Action(Of SystemManager.CountryCode))
            account.Currency = store.All(Of SystemManager.FinancialCurrency)().FirstOrDefault(Function(c) c.IsBaseCurrency)
            If element.@CreditLimit IsNot Nothing Then account.CreditLimit = Decimal.Parse(element.@CreditLimit, Globalization.CultureInfo.InvariantCulture)
            If element.@Country IsNot Nothing Then setCountry(store.All(Of SystemManager.CountryCode)().FirstOrDefault(Function(c) c.Code = element.@Country))
        End Sub

        Friend Sub Check(Of T As PersistentObject)(ByVal record As T, ByVal kind As String, ByVal reference As String, ByVal name As String, ByVal nominal As String, ByVal referenceOf As Func(Of T, String))
            If String.IsNullOrWhiteSpace(reference) Then Throw New SageAccountingException(kind & " account reference is required")
            If RecordStore.Active.All(Of T)().Any(Function(r) r IsNot record AndAlso String.Equals(referenceOf(r), reference, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SageAccountingException(kind & " account " & reference & " already exists")
            End If
            If String.IsNullOrWhiteSpace(name) Then Throw New SageAccountingException(kind & " account " & reference & " has no name")
            If Not String.IsNullOrEmpty(nominal) AndAlso Not RecordStore.Active.All(Of NominalLedger.NominalCode)().Any(Function(n) String.Equals(n.Reference, nominal, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SageAccountingException("Nominal code " & nominal & " does not exist")
            End If
        End Sub
    End Module

End Namespace

Namespace Sage.Accounting.SalesLedger

    Partial Public Class Customer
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
        Public ReadOnly Property CustomerAccount As New TraderAccount

        Protected Friend Overrides Function KeyText() As String
            Return Reference
        End Function

        Protected Friend Overrides Sub LoadFrom(ByVal element As XElement, ByVal store As RecordStore)
            TraderRules.Load(element, store, CustomerAccount, Sub(c) CountryCode = c)
        End Sub

        Public Overrides Sub Validate()
            TraderRules.Check(Me, "Customer", Reference, Name, DefaultNominalAccountNumber, Function(c) c.Reference)
        End Sub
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
        Public ReadOnly Property SupplierAccount As New TraderAccount

        Protected Friend Overrides Function KeyText() As String
            Return Reference
        End Function

        Protected Friend Overrides Sub LoadFrom(ByVal element As XElement, ByVal store As RecordStore)
            TraderRules.Load(element, store, SupplierAccount, Sub(c) CountryCode = c)
        End Sub

        Public Overrides Sub Validate()
            TraderRules.Check(Me, "Supplier", Reference, Name, DefaultNominalAccountNumber, Function(s) s.Reference)
        End Sub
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
