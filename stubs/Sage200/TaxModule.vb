' Stand-in for the Sage 200 API (Sage.Accounting.TaxModule): the company's tax codes, read from the data file.
Imports Sage.ObjectStore

Namespace Sage.Accounting.TaxModule

    Partial Public Class TaxCode
        Inherits PersistentObject

        Public Property Code As Short
        Public Property Name As String
        Public Property TaxRate As Decimal

        Protected Friend Overrides Function KeyText() As String
            Return Code.ToString()
        End Function
    End Class

    Partial Public Class TaxCodes
        Inherits PersistentObjectCollection(Of TaxCode)
    End Class

    Partial Public Class TaxCodeFactory
        Inherits PersistentObjectFactory(Of TaxCode)
        Public Shared ReadOnly Factory As New TaxCodeFactory

        ''' <summary>The tax code with this number, or Nothing when the company has none.</summary>
        Public Function FetchTaxCodeWithCode(ByVal code As Short) As TaxCode
            Return RecordStore.Active.All(Of TaxCode)().FirstOrDefault(Function(t) t.Code = code)
        End Function
    End Class

    Partial Public Class TaxCodesFactory
        Public Shared ReadOnly Factory As New TaxCodesFactory

        Public Function CreateNew() As TaxCodes
            Return New TaxCodes
        End Function
    End Class

End Namespace
