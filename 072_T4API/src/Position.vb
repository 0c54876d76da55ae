' Tracks one account's position in one market, including the unrealised profit and loss that is
' computed locally. PositionList creates one Position per market ID on first request. Each
' Position keeps the latest position message from the server and recomputes its two UPL values
' from the market's close-out prices and last trade. When those values change, it asks the Account
' to raise a position update. While UPL is enabled and the position is not flat, it keeps a
' best-only depth subscription on its market, so depth and settlement events keep driving
' recalculation.
Imports T4.Connections
Imports T4.Messages
Imports System.Collections.Concurrent

Public Class Position

    ''' <summary>
    ''' Starts as an empty message so the properties can be read before the first ProcessPosition
    ''' call.
    ''' </summary>
    Private moMessage As New MsgAccountPosition2
    ''' <summary>
    ''' WithEvents wires the three handlers at the end of the class to this market's events.
    ''' </summary>
    Private WithEvents moMarket As Market
    Public ReadOnly Account As Account
    ''' <summary>
    ''' mdecUPL is valued at the close-out bid or offer, and mdecUPLT at the last trade price. Both
    ''' are cash amounts in the market's currency.
    ''' </summary>
    Private mdecUPL As Decimal
    Private mdecUPLT As Decimal

    Friend Sub New(ByVal poMarket As Market, ByVal poAccount As Account)
        Me.Account = poAccount
        moMarket = poMarket
    End Sub

    ''' <summary>
    ''' When pbAccountComplete is False, the message is stored and UPL recalculated, but no update
    ''' is raised.
    ''' </summary>
    Friend Sub ProcessPosition(ByVal poMessage As MsgAccountPosition2, ByVal pbAccountComplete As Boolean)
        moMessage = poMessage
        If Me.Account.EnableUPL Then
            CalculateUPL()
            ' Depth is needed only while a position is open. A flat position releases the
            ' subscription.
            If Net <> 0 Then
                moMarket.DepthSubscribe(DepthBuffer.SmartTrade, DepthLevels.BestOnly)
            Else
                moMarket.DepthUnsubscribe()
            End If
        End If
        If pbAccountComplete Then
            Account.RaisePositionUpdate(Me)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when either UPL value changed. The depth and settlement handlers rely on
    ''' this to avoid raising repeated updates. A flat position skips both branches, so both values
    ''' become zero.
    ''' </summary>
    Friend Function CalculateUPL() As Boolean
        Dim bRes As Boolean = False
        Dim decUPL As Decimal = 0
        Dim decUPLT As Decimal = 0
        If moMessage.Buys > moMessage.Sells Then
            ' A long position closes out by selling, so the bid is used. The account's WideMarket
            ' amount is converted from USD into the market's currency before being passed on.
            Dim nextCloseOutBid = moMarket.GetBidPrice(FromUSD(Account.WideMarket))
            If nextCloseOutBid.HasValue Then
                ' For example, with Buys 5, Sells 2, a bid of 101 and an average open of 100, the
                ' result is (101 - 100) * 3 = 3 price units, which ToCash turns into cash using
                ' the market's conversion.
                decUPL = ((nextCloseOutBid.Value - AverageOpenPrice) * (moMessage.Buys - moMessage.Sells)).ToCash(moMarket.IMarketConversion)
            End If
            If moMarket.TradePrice.HasValue Then
                decUPLT = ((moMarket.TradePrice.Value - moMessage.AverageOpenPrice(moMarket.IMarketConversion)) * (moMessage.Buys - moMessage.Sells)).ToCash(moMarket.IMarketConversion)
            End If
        ElseIf moMessage.Buys < moMessage.Sells Then
            ' A short position closes out by buying, so the offer is used.
            Dim nextCloseOutOffer = moMarket.GetOfferPrice(FromUSD(Account.WideMarket))
            If nextCloseOutOffer.HasValue Then
                ' For example, with Buys 2, Sells 5, an offer of 99 and an average open of 100,
                ' the result is (99 - 100) * -3 = 3, a gain. A rising offer makes it negative.
                decUPL = ((nextCloseOutOffer.Value - AverageOpenPrice) * (moMessage.Buys - moMessage.Sells)).ToCash(moMarket.IMarketConversion)
            End If
            If moMarket.TradePrice.HasValue Then
                decUPLT = ((moMarket.TradePrice.Value - moMessage.AverageOpenPrice(moMarket.IMarketConversion)) * (moMessage.Buys - moMessage.Sells)).ToCash(moMarket.IMarketConversion)
            End If
        End If
        ' A missing price leaves that value at zero, which also counts as a change if it was
        ' nonzero before.
        If mdecUPL <> decUPL OrElse mdecUPLT <> decUPLT Then
            mdecUPL = decUPL
            mdecUPLT = decUPLT
            bRes = True
        End If
        Return bRes
    End Function

    Public ReadOnly Property Buys() As Integer
        Get
            Return moMessage.Buys
        End Get
    End Property

    Public ReadOnly Property Sells() As Integer
        Get
            Return moMessage.Sells
        End Get
    End Property
    Public ReadOnly Property WorkingBuys() As Integer
        Get
            Return moMessage.WorkingBuys
        End Get
    End Property

    Public ReadOnly Property WorkingSells() As Integer
        Get
            Return moMessage.WorkingSells
        End Get
    End Property

    Public ReadOnly Property UPL() As Decimal
        Get
            Return mdecUPL
        End Get
    End Property

    Public ReadOnly Property RPL() As Decimal
        Get
            Return moMessage.RPL
        End Get
    End Property

    Public ReadOnly Property UPLTrade() As Decimal
        Get
            Return mdecUPLT
        End Get
    End Property

    Public ReadOnly Property OvernightUPL() As Decimal
        Get
            Return moMessage.OvernightUPL
        End Get
    End Property

    Public ReadOnly Property AverageOpenPrice() As Decimal
        Get
            Return moMessage.AverageOpenPrice(moMarket.IMarketConversion)
        End Get
    End Property

    Public ReadOnly Property TotalBuyFillPrice() As Decimal
        Get
            Return moMessage.TotalBuyFillPrice(moMarket.IMarketConversion)
        End Get
    End Property

    Public ReadOnly Property TotalSellFillPrice() As Decimal
        Get
            Return moMessage.TotalSellFillPrice(moMarket.IMarketConversion)
        End Get
    End Property

    Public ReadOnly Property Margin() As Decimal
        Get
            Return moMessage.Margin
        End Get
    End Property

    Public ReadOnly Property Net() As Integer
        Get
            Return moMessage.Buys - moMessage.Sells
        End Get
    End Property

    Public ReadOnly Property Worst() As Integer
        Get
            ' Picks the side that moves the position further if all working orders fill. For
            ' example, Net 2, WorkingBuys 3, WorkingSells 10 compares 5 with |2 - 10| = 8 and
            ' returns -8. With WorkingSells 1 it compares 5 with 1 and returns 5.
            Return CInt(IIf(Net + moMessage.WorkingBuys > Math.Abs(Net - moMessage.WorkingSells), Net + moMessage.WorkingBuys, Net - moMessage.WorkingSells))
        End Get
    End Property

    Public ReadOnly Property PL() As Decimal
        Get
            ' Adds the server's realised P&L to the locally computed bid/offer UPL. PLTrade does
            ' the same with the trade-price UPL.
            Return moMessage.RPL + mdecUPL
        End Get
    End Property

    Public ReadOnly Property PLTrade() As Decimal
        Get
            Return moMessage.RPL + mdecUPLT
        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    ''' <summary>
    ''' Converts through the host currency data for this market's currency, so the values can be
    ''' combined with those of markets in other currencies.
    ''' </summary>
    Friend ReadOnly Property UPLUSD() As Decimal
        Get
            Return ToUSD(mdecUPL)
        End Get
    End Property

    Friend ReadOnly Property UPLTUSD() As Decimal
        Get
            Return ToUSD(mdecUPLT)
        End Get
    End Property

    Private Function ToUSD(ByVal pdecValue As Decimal) As Decimal
        Return Account.Host.CurrencyData.GetCurrency(moMarket.Currency).ToUSD(pdecValue)
    End Function

    Private Function FromUSD(ByVal pdecValue As Decimal) As Decimal
        Return Account.Host.CurrencyData.GetCurrency(moMarket.Currency).FromUSD(pdecValue)
    End Function

    Public ReadOnly Property FeesAndCommissions() As Decimal
        Get
            Return moMessage.FeesAndCommissions
        End Get
    End Property

    ''' <summary>
    ''' Keeps a best-only depth subscription requested whenever this position needs prices, so other
    ''' subscribers' changes do not drop it.
    ''' </summary>
    Private Sub moMarket_MarketCheckSubscription(ByVal e As MarketCheckSubscriptionEventArgs) Handles moMarket.MarketCheckSubscription
        If Account.EnableUPL AndAlso Net <> 0 Then
            e.DepthSubscribeAtLeast(DepthBuffer.SmartTrade, DepthLevels.BestOnly)
        End If
    End Sub

    Private Sub moMarket_MarketDepthUpdate(ByVal e As MarketDepthUpdateEventArgs) Handles moMarket.MarketDepthUpdate
        If Account.EnableUPL Then
            ' The check on the previous UPL values lets a position that has just gone flat
            ' recompute once and clear its stale values.
            If Net <> 0 OrElse mdecUPL <> 0 OrElse mdecUPLT <> 0 Then
                If CalculateUPL() Then
                    Account.RaisePositionUpdate(Me)
                End If
            End If
        End If
    End Sub

    Private Sub moMarket_MarketSettlement(ByVal e As MarketSettlementEventArgs) Handles moMarket.MarketSettlement
        If Account.EnableUPL Then
            ' Uses the same recalculation rule as the depth handler, triggered by a settlement
            ' event.
            If Net <> 0 OrElse mdecUPL <> 0 OrElse mdecUPLT <> 0 Then
                If CalculateUPL() Then
                    Account.RaisePositionUpdate(Me)
                End If
            End If
        End If
    End Sub

End Class

Public Class PositionList
    Implements IEnumerable(Of Position)

    ''' <summary>
    ''' Keyed by MarketID, so each market has at most one Position per account.
    ''' </summary>
    Private moDic As New ConcurrentDictionary(Of String, Position)
    Private ReadOnly Account As Account

    Friend Sub New(ByVal poAccount As Account)
        Account = poAccount
    End Sub

    Default Public ReadOnly Property Item(ByVal MarketID As String) As Position
        Get
            Dim loMarket As Market = Account.Host.MarketData.GetMarket(MarketID)
            ' A market ID unknown to the host's market data is rejected here instead of creating a
            ' Position without a market.
            If loMarket Is Nothing Then Throw New ArgumentException("MarketID not loaded")
            Return GetPosition(loMarket)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal poMarket As Market) As Position
        Get
            Return GetPosition(poMarket)
        End Get
    End Property

    ''' <summary>
    ''' Checks only for positions already created and never creates one, unlike the indexers.
    ''' </summary>
    Public Function Contains(ByVal MarketID As String) As Boolean
        Return moDic.ContainsKey(MarketID)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return moDic.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Position) Implements IEnumerable(Of Position).GetEnumerator
        ' ConcurrentDictionary.Values is a snapshot, so positions added during enumeration are not
        ' seen and enumeration does not throw.
        Return moDic.Values.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator
    End Function

    Private Function GetPosition(ByVal poMarket As Market) As Position
        ' Under concurrent first access the factory may run more than once, but only one Position
        ' is stored and returned to every caller.
        Return moDic.GetOrAdd(poMarket.MarketID, Function(key) New Position(poMarket, Account))
    End Function

End Class
