Imports T4.Connections
Imports T4.Messages
Imports System.Collections.Concurrent

''' <summary>
''' One trade leg of an order, read from the order update's TradeLeg entry.
''' </summary>
Public Class TradeLeg

    Private ReadOnly moTradeLeg As Messages.MsgOrderUpdateD.TradeLeg
    Public ReadOnly Order As Order
    Public ReadOnly Index As Integer
    Public ReadOnly Leg As Market.LegItem

    Public ReadOnly Property TradeID As String
        Get
            ' Built from the order's UniqueID and this leg's Index, so UniqueID "A1" with
            ' Index 2 gives "A1_2_TL". The ID is unique only while Index is unique within the
            ' order.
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

    ''' <summary>
    ''' A positive leg volume trades in the order's direction, and zero or negative reverses it.
    ''' A Buy order with leg volume -1 gives Sell. A Sell order with -1 gives Buy.
    ''' </summary>
    Public ReadOnly Property BuySell As BuySell
        Get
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
        ' Shows as volume@price, with the price formatted by the leg market's conversion.
        Return String.Format("{0}@{1}", Volume, T4.Price.ToDisplay(Leg.Market.IMarketConversion, New T4.Price(Price)))
    End Function

End Class

''' <summary>
''' Keeps legs in arrival order. Adding from several threads needs no lock.
''' </summary>
Public Class TradeLegList
    Implements IEnumerable(Of TradeLeg)

    Private moQueue As New ConcurrentQueue(Of TradeLeg)

    Friend Sub New()

    End Sub

    Friend Sub Add(ByVal poTradeLeg As TradeLeg)
        moQueue.Enqueue(poTradeLeg)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As TradeLeg
        Get
            ' Copies the whole queue on each call, so a loop by index costs O(n²). An index
            ' out of range throws IndexOutOfRangeException.
            Return moQueue.ToArray()(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of TradeLeg) Implements IEnumerable(Of TradeLeg).GetEnumerator
        ' Enumerates a snapshot, so legs added meanwhile are not seen.
        Return moQueue.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moQueue.GetEnumerator
    End Function

End Class

Public Class TradeList
    Implements IEnumerable(Of Trade)

    Private moQueue As New ConcurrentQueue(Of Trade)

    Friend Sub New()

    End Sub

    Friend Sub Add(ByVal poTrade As Trade)
        moQueue.Enqueue(poTrade)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Trade
        Get
            Return moQueue.ToArray()(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moQueue.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Trade) Implements IEnumerable(Of Trade).GetEnumerator
        Return moQueue.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moQueue.GetEnumerator
    End Function

    ''' <summary>
    ''' Shadows rather than Overrides, so this runs only through a TradeList reference; through
    ''' Object the default ToString is used. Trades are joined with ", ", and an empty list
    ''' gives "".
    ''' </summary>
    Public Shadows Function ToString() As String

        Dim lsRes As String = ""

        For Each loTrade As Trade In moQueue

            If lsRes <> "" Then lsRes += ", "
            lsRes += loTrade.ToString

        Next

        Return lsRes

    End Function

End Class
