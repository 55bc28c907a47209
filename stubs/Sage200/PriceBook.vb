' Stand-in for the Sage 200 API (Sage.Accounting.PriceBook): discount types and the best price for a customer.
Imports Sage.ObjectStore

Namespace Sage.Accounting.PriceBook

    Public Enum DiscountOrSurchargeTypeEnum
        DiscountValue = 0
        Percentage = 1
    End Enum

    ''' <summary>A selling price of a stock item in a price band (the data file's StockItemPrice).</summary>
    Partial Public Class StockItemPrice
        Inherits PersistentObject

        Public Property ItemCode As String
        Public Property PriceBand As String
        Public Property Price As Decimal
    End Class

    Partial Public Class PriceProfile
        Public Property Price As Decimal
    End Class

    ''' <summary>Evaluate gives the lowest price of the stock item over the company's price bands (0 if it has none).</summary>
    Partial Public Class BestPricePicker
        Public Property Customer As Sage.Accounting.SalesLedger.Customer
        Public Property StockItem As Sage.Accounting.Stock.StockItem
        Public Property Quantity As Decimal
        Public Property StockUnitMultiple As Decimal
        Public Property PricingUnit As Sage.Accounting.Stock.StockItemUnit
        Public Property TradingUnitMultiple As Decimal
        Public Property TradingCurrency As Object

        Public Function Evaluate() As PriceProfile
            If StockItem Is Nothing Then Throw New Sage.Accounting.Exceptions.SageAccountingException("No stock item to price")
            Dim prices = RecordStore.Active.All(Of StockItemPrice)().Where(Function(p) String.Equals(p.ItemCode, StockItem.KeyText(), StringComparison.OrdinalIgnoreCase)).ToList()
            Return New PriceProfile With {.Price = If(prices.Count = 0, 0D, prices.Min(Function(p) p.Price))}
        End Function
    End Class

End Namespace
