' Presents one traded leg of an order on a multi-leg market as read-only values. Most values are
' read straight from the leg record of an order update message. Each TradeLeg is tied to its Order
' and to a market leg. Its identifier and its buy/sell side are derived from that order, and its
' display text uses the leg's own market.
Imports T4.Connections
Imports T4.Messages
Imports System.Collections.Concurrent

Public Class TradeLeg

    Private ReadOnly moTradeLeg As Messages.MsgOrderUpdateD.TradeLeg
    Public ReadOnly Order As Order
    Public ReadOnly Index As Integer
    Public ReadOnly Leg As Market.LegItem

    Public ReadOnly Property TradeID As String
        Get
            ' For example, an order whose UniqueID is "X1" with Index 2 gives "X1_2_TL". This is
            ' distinct per leg only while indexes within one order differ.
            Return String.Format("{0}_{1}_TL", Order.UniqueID, Index)
        End Get
    End Property

    Public ReadOnly Property LegIndex As Integer
        Get
            Return moTradeLeg.LegIndex
        End Get
    End Property

    Public ReadOnly Property Volume As Integer
        Get
            Return moTradeLeg.Volume
        End Get
    End Property

    Public ReadOnly Property ResidualVolume As Integer
        Get
            Return moTradeLeg.ResidualVolume
        End Get
    End Property

    Public ReadOnly Property Price As Decimal
        Get
            ' The message price is converted to Decimal for callers.
            Return CDec(moTradeLeg.Price)
        End Get
    End Property

    Public ReadOnly Property Time As Date
        Get
            Return moTradeLeg.Time
        End Get
    End Property

    Public ReadOnly Property ExchangeTradeID As String
        Get
            Return moTradeLeg.ExchangeTradeID
        End Get
    End Property

    Public ReadOnly Property ExchangeTime As Date
        Get
            Return moTradeLeg.ExchangeTime
        End Get
    End Property

    Public ReadOnly Property ContraTrader As String
        Get
            Return moTradeLeg.ContraTrader
        End Get
    End Property

    Public ReadOnly Property ContraBroker As String
        Get
            Return moTradeLeg.ContraBroker
        End Get
    End Property

    Public ReadOnly Property TradeDate As Date
        Get
            Return moTradeLeg.TradeDate
        End Get
    End Property

    Public ReadOnly Property BuySell As BuySell
        Get
            ' The leg trades on the order's side when its volume is positive and on the opposite
            ' side otherwise. For example, on a Sell order, volume 3 is a Sell and volume -3 is a
            ' Buy.
            If Order.BuySell = BuySell.Buy Then
                If moTradeLeg.Volume > 0 Then Return BuySell.Buy Else Return BuySell.Sell
            ElseIf moTradeLeg.Volume > 0 Then
                Return BuySell.Sell
            Else
                Return BuySell.Buy
            End If
        End Get
    End Property

    Friend Sub New(ByVal poOrder As Order, ByVal piIndex As Integer, ByVal poLeg As Market.LegItem, ByVal poTradeLeg As Messages.MsgOrderUpdateD.TradeLeg)
        Me.Order = poOrder
        Me.Index = piIndex
        Me.Leg = poLeg
        moTradeLeg = poTradeLeg
    End Sub

    Public Overrides Function ToString() As String
        ' Formats as volume@price, for example "3@" followed by the price. The price is rendered
        ' with the leg market's conversion, not the order market's.
        Return String.Format("{0}@{1}", Volume, T4.Price.ToDisplay(Leg.Market.IMarketConversion, New T4.Price(Price)))
    End Function

End Class
