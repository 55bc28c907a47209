' Stand-in for the Sage 200 API (Sage.Accounting.Exceptions): the errors and warnings the host raises.
Namespace Sage.Accounting.Exceptions

    Public Class SageAccountingException
        Inherits Exception

        Public Sub New()
            MyBase.New("The Sage 200 operation was refused")
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class CustomerHasExceededCreditLimitException : Inherits SageAccountingException : End Class
    Public Class CustomerOnHoldException : Inherits SageAccountingException : End Class
    Public Class DeliveryDateIsEarlierThanOrderDateException : Inherits SageAccountingException : End Class
    Public Class DeliveryDateIsInThePastException : Inherits SageAccountingException : End Class
    Public Class Ex10279Exception : Inherits SageAccountingException : End Class
    Public Class Ex10280Exception : Inherits SageAccountingException : End Class
    Public Class Ex20301Exception : Inherits SageAccountingException : End Class
    Public Class Ex20302Exception : Inherits SageAccountingException : End Class
    Public Class Ex20319Exception : Inherits SageAccountingException : End Class
    Public Class Ex20320Exception : Inherits SageAccountingException : End Class
    Public Class Ex21123Exception : Inherits SageAccountingException : End Class
    Public Class Ex21190Exception : Inherits SageAccountingException : End Class
    Public Class IdenticalCreditDebitCodesException : Inherits SageAccountingException : End Class
    Public Class InsufficientFreeStockException : Inherits SageAccountingException : End Class
    Public Class QuantityExceedsFreeStockAvailableException : Inherits SageAccountingException : End Class
    Public Class StockItemHasNoFreeStockException : Inherits SageAccountingException : End Class
    Public Class StockItemHoldingBelowMinimumLevelException : Inherits SageAccountingException : End Class
    Public Class StockItemHoldingBelowReorderLevelException : Inherits SageAccountingException : End Class
    Public Class StockItemHoldingExceedsMaximumException : Inherits SageAccountingException : End Class
    Public Class StockItemHoldingInsufficientException : Inherits SageAccountingException : End Class
    Public Class StockItemHoldingInsufficientReduceQuantityException : Inherits SageAccountingException : End Class
    Public Class StockLevelBelowZeroException : Inherits SageAccountingException : End Class

End Namespace
