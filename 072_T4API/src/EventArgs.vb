''' <summary>
''' Carriers for market, order, position and notification events, where each class only copies its
''' constructor arguments into public ReadOnly fields, so a handler can read them but not reassign
''' them. Most market classes pair a Market with the data that changed, and the order classes pair
''' an Account with orders, trades or legs plus a PossibleResend flag. MarketListEventArgs and
''' OrderSendEventArgs hand a caller-supplied Tag back with the result. Overloads that take a single
''' item wrap it in a new one-element list, so handlers see the same list shape from either
''' constructor.
''' </summary>
Public Class MarketDepthUpdateEventArgs

    Public ReadOnly Market As Market
    Public ReadOnly Depth As MarketDepth
    ''' <summary>
    ''' Stored as given alongside Depth; nothing checks it, so a caller passing Nothing leaves it
    ''' Nothing.
    ''' </summary>
    Public ReadOnly IndicativeOpen As MarketIndicativeOpen

    Public Sub New(ByVal poMarket As Market, ByVal poDepth As MarketDepth, ByVal poIndicativeOpen As MarketIndicativeOpen)
        Me.Market = poMarket
        Me.Depth = poDepth
        Me.IndicativeOpen = poIndicativeOpen
    End Sub
End Class
Public Class MarketDetailsEventArgs

    Public ReadOnly Market As Market

    Public Sub New(ByVal poMarket As Market)
        Me.Market = poMarket
    End Sub
End Class
Public Class MarketHighLowEventArgs

    Public ReadOnly Market As Market
    Public ReadOnly HighLow As MarketHighLow

    Public Sub New(ByVal poMarket As Market, ByVal poHighLow As MarketHighLow)
        Me.Market = poMarket
        Me.HighLow = poHighLow
    End Sub
End Class
Public Class MarketPriceLimitsEventArgs

    Public ReadOnly Market As Market
    Public ReadOnly PriceLimits As MarketPriceLimits

    Public Sub New(ByVal poMarket As Market, ByVal poPriceLimits As MarketPriceLimits)
        Me.Market = poMarket
        Me.PriceLimits = poPriceLimits
    End Sub
End Class
Public Class MarketSettlementEventArgs

    Public ReadOnly Market As Market
    Public ReadOnly Settlement As MarketSettlement

    Public Sub New(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement)
        Me.Market = poMarket
        Me.Settlement = poSettlement
    End Sub
End Class
Public Class MarketTradeEventArgs

    Public ReadOnly Market As Market
    Public ReadOnly Trade As MarketTrade

    Public Sub New(ByVal poMarket As Market, ByVal poTrade As MarketTrade)
        Me.Market = poMarket
        Me.Trade = poTrade
    End Sub
End Class
Public Class MarketListEventArgs

    ''' <summary>
    ''' By default numbering Success is 0 and ContractNotFoundOrPermissioned is 1, and the names
    ''' added below introduce no new values.
    ''' </summary>
    Enum StatusType
        Success
        ContractNotFoundOrPermissioned
        ' Names 001 (MilaTro) uses: a reply with the markets, and the reply that ends a request without markets.
        Complete = Success
        ''' <summary>
        ''' Because Final equals ContractNotFoundOrPermissioned (1), a test such as Status = Final
        ''' is true under either name, and ToString on that value may print either name, so compare
        ''' values rather than strings.
        ''' </summary>
        Final = ContractNotFoundOrPermissioned
    End Enum

    Public ReadOnly Markets As MarketList
    ''' <summary>
    ''' Not read here; it is handed back unchanged with the result, letting a handler match the
    ''' reply to the request that supplied it.
    ''' </summary>
    Public ReadOnly Tag As Object
    Public ReadOnly Status As StatusType

    ''' <summary>
    ''' Status comes last, and Markets keeps the caller's list reference, so later changes to that
    ''' list show through this object.
    ''' </summary>
    Public Sub New(ByVal poMarkets As MarketList, ByVal poTag As Object, ByVal penStatus As StatusType)
        Me.Markets = poMarkets
        Me.Tag = poTag
        Me.Status = penStatus
    End Sub
End Class
Public Class MarketRFQEventArgs

    Public ReadOnly Market As Market
    Public ReadOnly BuySell As BuySell
    Public ReadOnly Volume As Integer
    Public ReadOnly ID As String

    Public Sub New(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String)
        Me.Market = poMarket
        Me.BuySell = penBuySell
        ' Stored exactly as passed; no range check is made on the volume.
        Me.Volume = piVolume
        Me.ID = psID
    End Sub
End Class
Public Class NotificationEventArgs

    Public ReadOnly Text As String
    Public ReadOnly Important As Boolean
    Public ReadOnly Exchange As Exchange
    Public ReadOnly Market As Market

    ''' <summary>
    ''' No argument is validated, so any of the four fields may be Nothing if the caller passes it.
    ''' </summary>
    Public Sub New(ByVal psText As String, ByVal pbImportant As Boolean, ByVal poExchange As Exchange, ByVal poMarket As Market)
        Me.Text = psText
        Me.Important = pbImportant
        Me.Exchange = poExchange
        Me.Market = poMarket
    End Sub
End Class
Public Class OrderPerformanceEventArgs

    Public ReadOnly Account As Account
    ''' <summary>
    ''' The constructors take these in a different order: account, then the resend flag, then the
    ''' orders.
    ''' </summary>
    Public ReadOnly Orders As List(Of Order)
    Public ReadOnly PossibleResend As Boolean

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrders As List(Of Order))
        Me.Account = poAccount
        Me.PossibleResend = pbPossibleResend
        ' Keeps the caller's list rather than a copy, so adds or removes on that list later are
        ' visible here.
        Me.Orders = poOrders
    End Sub

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order)
        Me.Account = poAccount
        Me.PossibleResend = pbPossibleResend
        ' Passing Nothing here yields a list holding one Nothing entry, not an empty list.
        Me.Orders = New List(Of Order) From {poOrder}
    End Sub
End Class
Public Class OrderRemovedEventArgs

    Public ReadOnly Account As Account
    ''' <summary>
    ''' Unlike the other order classes this one has no PossibleResend flag.
    ''' </summary>
    Public ReadOnly Orders As List(Of Order)

    Public Sub New(ByVal poAccount As Account, ByVal poOrders As List(Of Order))
        Me.Account = poAccount
        Me.Orders = poOrders
    End Sub
End Class
Public Class OrderSendEventArgs

    ''' <summary>
    ''' Carries no Account, unlike the other order classes; Tag goes back to the sender unchanged.
    ''' </summary>
    Public ReadOnly Orders As List(Of Order)
    Public ReadOnly Tag As Object

    Public Sub New(ByVal poOrders As List(Of Order), ByVal poTag As Object)
        Me.Orders = poOrders
        Me.Tag = poTag
    End Sub
End Class
Public Class OrderTradeEventArgs

    Public ReadOnly Account As Account
    Public ReadOnly Order As Order
    Public ReadOnly Trades As List(Of Trade)
    Public ReadOnly PossibleResend As Boolean

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order, ByVal poTrade As Trade)
        Me.Account = poAccount
        Me.PossibleResend = pbPossibleResend
        Me.Order = poOrder
        ' Single-trade form: one Trade becomes a new one-element list, matching the shape of the
        ' list overload below.
        Me.Trades = New List(Of Trade) From {poTrade}
    End Sub

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order, ByVal poTrades As List(Of Trade))
        Me.Account = poAccount
        Me.PossibleResend = pbPossibleResend
        Me.Order = poOrder
        Me.Trades = poTrades
    End Sub
End Class
Public Class OrderTradeLegEventArgs

    Public ReadOnly Account As Account
    Public ReadOnly Order As Order
    Public ReadOnly TradeLegs As List(Of TradeLeg)
    Public ReadOnly PossibleResend As Boolean

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
        Me.Account = poAccount
        Me.PossibleResend = pbPossibleResend
        Me.Order = poOrder
        ' Same single-item wrapping as the trade class, applied to one trade leg.
        Me.TradeLegs = New List(Of TradeLeg) From {poTradeLeg}
    End Sub

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order, ByVal poTradeLegs As List(Of TradeLeg))
        Me.Account = poAccount
        Me.PossibleResend = pbPossibleResend
        Me.Order = poOrder
        Me.TradeLegs = poTradeLegs
    End Sub
End Class
Public Class OrderUpdateEventArgs

    Public ReadOnly Account As Account
    Public ReadOnly PossibleResend As Boolean
    Public ReadOnly Orders As List(Of Order)

    ''' <summary>
    ''' Orders is stored by reference here, while the single-order overload below builds a fresh
    ''' list.
    ''' </summary>
    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrders As List(Of Order))
        Me.Account = poAccount
        Me.PossibleResend = pbPossibleResend
        Me.Orders = poOrders
    End Sub

    Public Sub New(ByVal poAccount As Account, ByVal pbPossibleResend As Boolean, ByVal poOrder As Order)
        Me.Account = poAccount
        Me.PossibleResend = pbPossibleResend
        Me.Orders = New List(Of Order) From {poOrder}
    End Sub
End Class
Public Class PositionUpdateEventArgs

    Public ReadOnly Account As Account
    ''' <summary>
    ''' A single position per event, whereas the order events carry lists.
    ''' </summary>
    Public ReadOnly Position As Position

    Public Sub New(ByVal poAccount As Account, ByVal poPosition As Position)
        Me.Account = poAccount
        Me.Position = poPosition
    End Sub
End Class
