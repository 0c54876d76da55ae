''' <summary>
''' Presents one fill of an order as a read-only object. The fill data stays in the message entry
''' the trade was built from, and each property reads straight from that entry. The owning Order,
''' the fill's Index and its Market are set once in the constructor. TradeID and ToString are
''' derived from these values.
''' </summary>
Public Class Trade

    Private ReadOnly moMsg As Messages.MsgOrderUpdateD.Trade

    Public ReadOnly Order As Order
    Public ReadOnly Index As Integer
    Public ReadOnly Market As Market

    Public ReadOnly Property TradeID As String
        Get
            ' Joins the order's UniqueID and the fill index, so order "A1" with index 2 gives
            ' "A1_2_T"; the ID is unique only while index values are unique within an order.
            Return String.Format("{0}_{1}_T", Order.UniqueID, Index)
        End Get
    End Property

    Public ReadOnly Property Volume As Integer
        Get
            Return moMsg.Volume
        End Get
    End Property

    Public ReadOnly Property Price As Decimal
        Get
            Return moMsg.Price
        End Get
    End Property

    Public ReadOnly Property ResidualVolume As Integer
        Get
            Return moMsg.ResidualVolume
        End Get
    End Property

    Public ReadOnly Property Time As Date
        Get
            Return moMsg.Time
        End Get
    End Property

    Public ReadOnly Property ExchangeTradeID As String
        Get
            Return moMsg.ExchangeTradeID
        End Get
    End Property

    Public ReadOnly Property ExchangeTime As Date
        Get
            Return moMsg.ExchangeTime
        End Get
    End Property

    Public ReadOnly Property ContraTrader As String
        Get
            Return moMsg.ContraTrader
        End Get
    End Property

    Public ReadOnly Property ContraBroker As String
        Get
            Return moMsg.ContraBroker
        End Get
    End Property

    Public ReadOnly Property TradeDate As Date
        Get
            Return moMsg.TradeDate
        End Get
    End Property

    Friend Sub New(ByVal poOrder As Order, piIndex As Integer, poMarket As Market, poTrade As Messages.MsgOrderUpdateD.Trade)
        Me.Order = poOrder
        Me.Index = piIndex
        Me.Market = poMarket
        Me.moMsg = poTrade
    End Sub

    Public Overrides Function ToString() As String
        ' Shows volume and price as "volume@price", with the price formatted through the market's
        ' conversion.
        Return String.Format("{0}@{1}", Me.Volume, T4.Price.ToDisplay(Me.Market.IMarketConversion, New T4.Price(Me.Price)))
    End Function

End Class
