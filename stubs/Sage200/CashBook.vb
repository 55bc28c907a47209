' Stand-in for the Sage 200 API (Sage.Accounting.CashBook): the cash book module and the company's bank accounts,
' read from the data file.
Imports Sage.ObjectStore

Namespace Sage.Accounting.CashBook

    ''' <summary>The cash book module; it is enabled unless the data file holds a CashBookModule with Enabled="false".</summary>
    Partial Public Class CashBookModule
        Inherits PersistentObject

        Public Property Enabled As Boolean = True
    End Class

    Partial Public Class CashBookModuleFactory
        Public Shared ReadOnly Factory As New CashBookModuleFactory

        Public Function Fetch() As CashBookModule
            Return If(RecordStore.Active.All(Of CashBookModule)().FirstOrDefault(), New CashBookModule)
        End Function
    End Class

    Partial Public Class Bank
        Inherits PersistentObject

        Public Property Code As String
        Public Property Name As String

        Protected Friend Overrides Function KeyText() As String
            Return Code
        End Function
    End Class

    Partial Public Class Banks
        Inherits PersistentObjectCollection(Of Bank)
    End Class

    Partial Public Class BanksFactory
        Public Shared ReadOnly Factory As New BanksFactory

        Public Function CreateNew() As Banks
            Return New Banks
        End Function
    End Class

End Namespace
