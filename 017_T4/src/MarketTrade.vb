''' <summary>
''' Wraps the trade part of one depth message for a market: when it was traded, the total volume and
''' the last trade. The constructor without a message starts from empty trade data, so a market
''' always has a trade snapshot before any depth message arrives.
''' </summary>
Friend Class MarketTrade
    Public ReadOnly moRTDServer As RTD
    Public ReadOnly Market As Market
    Private moTrade As New Messages.MsgRTDMarketDepth.TradeData
#Region "Constructor"
    Friend Sub New(rtdserver As RTD, poMarket As Market)
        moRTDServer = rtdserver
        Me.Market = poMarket
    End Sub

    Friend Sub New(rtdserver As RTD, poMarket As Market, poMessage As Messages.MsgRTDMarketDepth)
        moRTDServer = rtdserver
        Me.Market = poMarket
        moTrade = poMessage.GetTrade
    End Sub
#End Region

    Public ReadOnly Property Time As DateTime
        Get
            Return moTrade.Time
        End Get
    End Property

    Public ReadOnly Property TotalTradedVolume As Integer
        Get
            Return moTrade.TotalTradedVolume
        End Get
    End Property

    Private moLastTrade As PriceVolume = Nothing
    ''' <summary>
    ''' Built on first read and cached. A last trade volume of zero or less gives an empty
    ''' PriceVolume instead of a priced one.
    ''' </summary>
    Public ReadOnly Property LastTrade As PriceVolume
        Get
            If moLastTrade Is Nothing Then
                If moTrade.LastTradeVolume > 0 Then
                    moLastTrade = New PriceVolume(Market, moTrade.LastTradePrice, moTrade.LastTradeVolume, 0, 2)
                Else
                    moLastTrade = New PriceVolume
                End If
            End If
            Return moLastTrade
        End Get
    End Property
End Class
