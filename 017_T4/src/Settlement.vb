' Pairs a market settlement message with the RTD server and market it belongs to, and exposes the
' settlement and held prices by reading them through from that message. One constructor wraps a
' received message. The other builds a blank message and marks the settlement as empty.
Imports T4.Messages

Friend Class Settlement

    Private ReadOnly moRTDServer As RTD
    Private ReadOnly moMarket As Market
    Private ReadOnly moSettlement As MsgRTDMarketSettlement

    Private mbEmptySettlement As Boolean = True

    ''' <summary>
    ''' Create a fake settlement that can be used for reconnecting in RTD to clear the RTD server out
    ''' </summary>
    Friend Sub New(ByVal poRTDServer As RTD, ByVal poMarket As Market)
        MyBase.New()

        moRTDServer = poRTDServer
        moMarket = poMarket
        moSettlement = New MsgRTDMarketSettlement()
        mbEmptySettlement = True
    End Sub

    Friend Sub New(ByVal poRTDServer As RTD, ByVal poMarket As Market, ByVal poMessage As MsgRTDMarketSettlement)
        MyBase.New()

        moRTDServer = poRTDServer
        moMarket = poMarket
        moSettlement = poMessage
        mbEmptySettlement = False
    End Sub

    Public ReadOnly Property RTDServer() As RTD
        Get
            Return moRTDServer
        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    ''' <summary>
    ''' For an empty settlement this is whatever a new MsgRTDMarketSettlement holds.
    ''' </summary>
    Public ReadOnly Property SettlementPrice() As Price?
        Get
            Return moSettlement.SettlementPrice
        End Get
    End Property

    Public ReadOnly Property SettlementHeldPrice() As Price?
        Get
            Return moSettlement.SettlementHeldPrice
        End Get
    End Property

End Class
