' Adds a carriage additional-charge line to a sales order, priced from the supplied unit price.
Imports QlmLicenseLib
Imports Sage.Accounting.SOP
Imports Sage.Accounting.Common
Imports Sage.Accounting.Purchasing
Imports Sage.Accounting.Financials
Imports Sage.Accounting.Nominal
Imports Sage.Accounting.TradeFinance
Imports Sage.Accounting.Utilities
Imports Sage.Accounting.CashBook
Imports Sage.Accounting.Stock
Imports Sage.ObjectStore
Partial Public Class Form1
    Inherits Form

    Private Sub AddAdditionalChargeLine(ByVal sopOrder As SOPOrderReturn, ByVal sopLedger As SOPLedger, ByVal UnitPrice As Double)
        Dim newLine As New SOPAdditionalChargeLine
        newLine.SOPOrderReturn = sopOrder
        Dim charges As New SOPAdditionalCharges
        ' Only stored charges whose Code is Carriage are queried, and the first match supplies the
        ' charge.
        charges.Query.Filters.Add(New Filter("Code", "Carriage"))
        Dim charge As SOPAdditionalCharge = charges.First
        ' If no match is found, nothing is added and the order is left unchanged.
        If Not charge Is Nothing Then
            newLine.StoredCharge = charge
            ' The Double price is converted to Decimal.
            newLine.ChargeValue = CDec(UnitPrice)
            sopOrder.Lines.Add(newLine)
            ' The line joins the order's lines before Post is called on it.
            newLine.Post()
        End If
    End Sub
End Class
