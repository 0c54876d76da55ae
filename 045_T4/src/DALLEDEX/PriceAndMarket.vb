' Pairs an optional price with an optional market conversion. ToString uses the market's display
' format when a market is present, otherwise the raw price, or an empty string when neither is
' set.
Imports T4

Namespace T4
Public Class PriceAndMarket
    Public ReadOnly Price As Price?
    Public ReadOnly Market As Price.IMarketConversion

    Public Sub New(ByVal poMarket As Price.IMarketConversion, ByVal poPrice As Price?)
        Market = poMarket
        Price = poPrice
    End Sub

    Public Overrides Function ToString() As String
        If (Market IsNot Nothing) Then
            Return T4.Price.ToDisplay(Market, Price)
        ElseIf (Price.HasValue) Then
            Return Price.ToString()
        Else
            Return ""
        End If
    End Function
End Class
End Namespace
