' Keeps a market's traded volume per price by wrapping one trade-volume message. The message is
' replaced whole when a complete snapshot arrives, and depth trades add to it one trade at a time.
' Count and both indexers read the message's price-sorted list, and each lookup wraps the entry it
' finds in a new VolumeItem.
Option Explicit On
Option Strict On

Imports T4MTDeprecated = T4.Messages.MsgMarketTradeVolumeD

Public Class MarketTradeVolume

    ''' <summary>
    ''' Read-only view over one stored trade-volume entry, with its price given as Decimal.
    ''' </summary>
    Public Class VolumeItem

        Private moItem As T4MTDeprecated.TradeVolume

        Friend Sub New(ByVal poItem As T4MTDeprecated.TradeVolume)
            moItem = poItem
        End Sub

        Public ReadOnly Property Price() As Decimal
            Get
                Return CDec(moItem.Price)
            End Get
        End Property

        Public ReadOnly Property Volume() As Integer
            Get
                Return moItem.Volume
            End Get
        End Property

        Public ReadOnly Property Time() As DateTime
            Get
                Return moItem.Time
            End Get
        End Property

    End Class

    Private moMsg As New T4MTDeprecated
    ''' <summary>
    ''' Starts with an empty message whose Complete flag comes from the caller, so Complete has a
    ''' value before any snapshot arrives.
    ''' </summary>
    Friend Sub New(ByVal pbComplete As Boolean)
        moMsg.Complete = pbComplete
    End Sub

    Friend Sub ProcessTradeVolume(poMessage As Messages.MsgMarketTradeVolumeD, piTTV As Integer)
        ' Incomplete messages are dropped. A complete one replaces every held level, including
        ' depth trades added before it.
        If poMessage.Complete Then moMsg = poMessage
    End Sub

    Friend Sub ProcessDepthTrade(ByVal poTrade As MarketTrade)
        ' Zero or negative volumes add nothing, and a trade with no price is recorded at the
        ' default price. Flushing right after queuing makes the trade visible to Count and the
        ' indexers at once.
        If poTrade.Volume > 0 Then
            moMsg.QueueUpdateTrade(New Price(poTrade.Price.GetValueOrDefault()), poTrade.Volume, poTrade.Time, True)
            moMsg.FlushQueue()
        End If
    End Sub

    Public ReadOnly Property Complete As Boolean
        Get
            Return moMsg.Complete
        End Get
    End Property
    Default Public ReadOnly Property Item(index As Integer) As MarketTradeVolume.VolumeItem
        Get
            ' The index is a position in price order, not a price, and an out-of-range index
            ' throws instead of returning Nothing.
            Dim volume As T4MTDeprecated.TradeVolume = moMsg.GetList().Values(index)
            If volume Is Nothing Then Return Nothing Else Return New VolumeItem(volume)
        End Get
    End Property


    Default Public ReadOnly Property Item(ByVal poPrice As Decimal) As MarketTradeVolume.VolumeItem
        Get
            Dim list As SortedList(Of Price, T4MTDeprecated.TradeVolume) = moMsg.GetList
            ' A linear scan that returns the first entry whose price equals poPrice, or Nothing if
            ' none does.
            For Each volume As T4MTDeprecated.TradeVolume In list.Values
                If volume.Price = poPrice Then Return New VolumeItem(volume)
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moMsg.GetList.Count
        End Get
    End Property

    Friend Sub Clear()
        ' A fresh message drops every level but keeps Complete as it was.
        Dim loMsg As New T4MTDeprecated
        loMsg.Complete = moMsg.Complete
        moMsg = loMsg
    End Sub

End Class
