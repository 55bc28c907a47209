' Stand-in for the Sage 200 API (Sage.Accounting.SystemManager): country codes and the company's currencies.
Imports Sage.ObjectStore

Namespace Sage.Accounting.SystemManager

    Partial Public Class CountryCode
        Inherits PersistentObject

        Public Property Code As String
        Public Property Name As String

        Protected Friend Overrides Function KeyText() As String
            Return Code
        End Function
    End Class

    Partial Public Class CountryCodes
        Inherits PersistentObjectCollection(Of CountryCode)
    End Class

    Partial Public Class CountryCodeFactory
        Inherits PersistentObjectFactory(Of CountryCode)
        Public Shared ReadOnly Factory As New CountryCodeFactory
    End Class

    Partial Public Class CountryCodesFactory
        Public Shared ReadOnly Factory As New CountryCodesFactory

        Public Function CreateNew() As CountryCodes
            Return New CountryCodes
        End Function
    End Class

    Partial Public Class FinancialCurrency
        Inherits PersistentObject

        Public Property Code As String
        Public Property IsBaseCurrency As Boolean

        Protected Friend Overrides Function KeyText() As String
            Return Code
        End Function
    End Class

    Partial Public Class FinancialCurrencies
        Inherits PersistentObjectCollection(Of FinancialCurrency)

        ''' <summary>The company's base currency (the one the data file marks IsBaseCurrency).</summary>
        Public ReadOnly Property BaseCurrency As FinancialCurrency
            Get
                Dim all As List(Of FinancialCurrency) = Items()
                Return If(all.FirstOrDefault(Function(c) c.IsBaseCurrency), all.FirstOrDefault())
            End Get
        End Property
    End Class

    Partial Public Class FinancialCurrenciesFactory
        Public Shared ReadOnly Factory As New FinancialCurrenciesFactory

        Public Function CreateNew() As FinancialCurrencies
            Return New FinancialCurrencies
        End Function
    End Class

End Namespace
