' Wraps one incoming contract feed message for event handlers as a list of typed items, each with
' a market ID and a time. Each constructor takes the contract and one message kind: quotes,
' trade-side updates or a snapshot response. It copies the message's mode and turns every entry
' into an Item subclass, which keeps a reference to that entry and reads its values on each
' property access. Nullable wire prices come out as Decimal?, so an absent price stays Nothing
' instead of turning into zero. ToString prints a header line and then one line per item for
' tracing.
Imports System.Collections.ObjectModel
Imports System.Text
Imports T4.Messages

Public Class ContractFeedEventArgs
  Public ReadOnly Contract As Contract
  Public ReadOnly Mode As MarketMode
  ''' <summary>
  ''' Filled only by the constructors, in the order the message enumerates its entries. Since it is
  ''' private and nothing else adds or removes entries, Items is fixed once the instance exists.
  ''' </summary>
  Private ReadOnly moItems As New List(Of Item)
  ''' <summary>
  ''' AsReadOnly builds a new wrapper on each call, so handlers can read the entries but cannot
  ''' change the list. Count is 0 when the message carried no entries.
  ''' </summary>
  Public ReadOnly Property Items As ReadOnlyCollection(Of Item)
    Get
      Return moItems.AsReadOnly
    End Get
  End Property
  ''' <summary>
  ''' Quote message: each quote becomes one Quote item, so a message with three quotes yields three
  ''' items, all sharing this event's Contract and Mode.
  ''' </summary>
  Friend Sub New(poContract As Contract, poMessage As MsgContractQuoteD)
    Me.Contract = poContract
    Mode = poMessage.Mode
    For Each loItem As MsgContractQuoteD.Quote In poMessage.Quotes
      moItems.Add(New Quote(loItem))
    Next
  End Sub
  ''' <summary>
  ''' Trade message: its entries are of mixed kinds, so the Type tag chooses the wrapper class. Each
  ''' wrapper stores the entry in a field typed to the matching entry shape, which is why each tag
  ''' must stay paired with its class below.
  ''' </summary>
  Friend Sub New(poContract As Contract, poMessage As MsgContractTradeD2)
    Me.Contract = poContract
    Mode = poMessage.Mode
    For Each loItem As MsgContractTradeD2.Item In poMessage.Items
      ' Ten tags are handled, each mapping to exactly one wrapper class of the same name.
      Select Case loItem.Type
        Case MsgContractTradeD2.ItemType.Trade
          moItems.Add(New Trade(loItem))
        Case MsgContractTradeD2.ItemType.Settlement
          moItems.Add(New Settlement(loItem))
        Case MsgContractTradeD2.ItemType.HeldSettlement
          moItems.Add(New HeldSettlement(loItem))
        Case MsgContractTradeD2.ItemType.OpenInterest
          moItems.Add(New OpenInterest(loItem))
        Case MsgContractTradeD2.ItemType.PrevOpenInterest
          moItems.Add(New PrevOpenInterest(loItem))
        Case MsgContractTradeD2.ItemType.ClearedVolume
          moItems.Add(New ClearedVolume(loItem))
        Case MsgContractTradeD2.ItemType.Open
          moItems.Add(New [Open](loItem))
        Case MsgContractTradeD2.ItemType.High
          moItems.Add(New High(loItem))
        Case MsgContractTradeD2.ItemType.Low
          moItems.Add(New Low(loItem))
        ' There is no Case Else, so an entry whose Type matches none of these ten cases is
        ' dropped. A message made up only of such entries gives an event with zero items.
        Case MsgContractTradeD2.ItemType.ExpiryMode
          moItems.Add(New ExpiryMode(loItem))
      End Select
    Next
  End Sub
  ''' <summary>
  ''' Snapshot response: one Snapshot item per market, so a response covering four markets yields
  ''' four items.
  ''' </summary>
  Friend Sub New(poContract As Contract, poMessage As MsgContractSnapshotResponseD)
    Me.Contract = poContract
    Mode = poMessage.Mode
    ' Markets is read through its Values, so item order follows that collection's enumeration and
    ' is not sorted by market ID here.
    For Each loItem As MsgContractSnapshotResponseD.Market In poMessage.Markets.Values
      moItems.Add(New Snapshot(loItem))
    Next
  End Sub
  ''' <summary>
  ''' The result is built from Items, so its line count equals one header line plus the number of
  ''' lines each item prints.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim loBuilder As New StringBuilder
    ' The header joins the exchange and contract IDs with a backslash. For exchange EX, contract
    ' C1 and two items it reads "[EX\C1] Mode: <mode> Items: 2". Contract and its Exchange must be
    ' set, or this line throws a NullReferenceException.
    loBuilder.AppendLine($"[{Contract.Exchange.ExchangeID}\{Contract.ContractID}] Mode: {Mode} Items: {Items.Count}")
    ' Each item supplies its own one-line text, except Snapshot, whose text spans several lines.
    For Each loItem As Item In Items
      loBuilder.AppendLine(loItem.ToString)
    Next
    Return loBuilder.ToString
  End Function

  ''' <summary>
  ''' Common base for every feed entry. Each subclass maps MarketID and Time straight to its wrapped
  ''' message entry, so code that needs only those two values can walk Items without checking the
  ''' concrete type.
  ''' </summary>
  Public MustInherit Class Item
    Public MustOverride ReadOnly Property MarketID() As String
    Public MustOverride ReadOnly Property Time() As DateTime
  End Class
  ''' <summary>
  ''' One quote entry: bid and offer, each as a volume and an optional price, plus the real bid and
  ''' real offer pairs.
  ''' </summary>
  Public Class Quote
    Inherits Item
    ''' <summary>
    ''' The wrapped quote entry. Properties read it on every access rather than copying values at
    ''' construction.
    ''' </summary>
    Private ReadOnly Item As MsgContractQuoteD.Quote
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property BidPrice() As Decimal?
      Get
        ' A Price? without a value maps to Nothing, and one with a value goes through the
        ' Price-to-Decimal conversion. Every nullable price property in this file uses the same
        ' pattern, so a missing bid never reads as 0.
        Dim po As Price? = Item.BidPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    ''' <summary>
    ''' Volumes are plain Integer and are returned even when the matching price is Nothing.
    ''' </summary>
    Public ReadOnly Property BidVolume() As Integer
      Get
        Return Item.BidVolume
      End Get
    End Property
    Public ReadOnly Property OfferPrice() As Decimal?
      Get
        Dim po As Price? = Item.OfferPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property OfferVolume() As Integer
      Get
        Return Item.OfferVolume
      End Get
    End Property
    Public ReadOnly Property BidRealPrice() As Decimal?
      Get
        Dim po As Price? = Item.BidRealPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property BidRealVolume() As Integer
      Get
        Return Item.BidRealVolume
      End Get
    End Property
    Public ReadOnly Property OfferRealPrice() As Decimal?
      Get
        Dim po As Price? = Item.OfferRealPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property OfferRealVolume() As Integer
      Get
        Return Item.OfferRealVolume
      End Get
    End Property

    ''' <summary>
    ''' Only stores the reference and validates nothing, so a Nothing entry surfaces only later, as
    ''' a NullReferenceException when a property is read.
    ''' </summary>
    Friend Sub New(poItem As MsgContractQuoteD.Quote)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      ' A missing price interpolates as empty text. A bid of volume 5 with no price therefore
      ' prints "Bid: 5@".
      Return $"Quote [{MarketID}] {Time} Bid: {BidVolume}@{BidPrice} Offer: {OfferVolume}@{OfferPrice} RealBid: {BidRealVolume}@{BidRealPrice} RealOffer: {OfferRealVolume}@{OfferRealPrice}"
    End Function
  End Class
  ''' <summary>
  ''' One trade entry: running totals for the market, plus details of the last trade.
  ''' </summary>
  Public Class Trade
    Inherits Item
    ''' <summary>
    ''' Typed as the trade entry, while the constructor receives the general trade-message entry.
    ''' </summary>
    Private ReadOnly Item As MsgContractTradeD2.Trade
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property TotalTradedVolume() As Integer
      Get
        Return Item.TotalTradedVolume
      End Get
    End Property
    Public ReadOnly Property TotalTradeCount() As Integer
      Get
        Return Item.TotalTradeCount
      End Get
    End Property
    ''' <summary>
    ''' Unlike the nullable prices elsewhere in this file, this returns a plain Decimal taken from
    ''' the entry's last trade price.
    ''' </summary>
    Public ReadOnly Property LastTradePrice() As Decimal
      Get
        Return Item.LastTradePrice
      End Get
    End Property
    Public ReadOnly Property LastTradeVolume() As Integer
      Get
        Return Item.LastTradeVolume
      End Get
    End Property
    Public ReadOnly Property DueToSpread() As Boolean
      Get
        Return Item.DueToSpread
      End Get
    End Property
    Public ReadOnly Property AtBidOrOffer() As BidOffer
      Get
        Return Item.AtBidOrOffer
      End Get
    End Property
    Public ReadOnly Property OrderVolumes() As Integer()
      Get
        Return Item.OrderVolumes
      End Get
    End Property

    ''' <summary>
    ''' The outer constructor calls this only for entries whose Type tag is Trade.
    ''' </summary>
    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      ' OrderVolumes is joined with commas, so the array {3, 1, 2} prints as "3,1,2".
      Return $"Trade [{MarketID}] {Time} TTV: {TotalTradedVolume} TTC: {TotalTradeCount} LastTrade: {LastTradeVolume}@{LastTradePrice} DueToSpread: {DueToSpread} AtBidOrOffer: {AtBidOrOffer} OrderVolumes: {String.Join(",", OrderVolumes)}"
    End Function
  End Class
  ''' <summary>
  ''' Settlement, HeldSettlement, Open, High and Low all have the same shape: an optional Price and
  ''' a TradeDate next to MarketID and Time. Each wraps its own entry type.
  ''' </summary>
  Public Class Settlement
    Inherits Item
    ''' <summary>
    ''' Reached only through entries tagged Settlement in the outer constructor's Select Case.
    ''' </summary>
    Private ReadOnly Item As MsgContractTradeD2.Settlement
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    ''' <summary>
    ''' Nothing when the entry has no price, so a settlement line can print "Price: " with nothing
    ''' after it.
    ''' </summary>
    Public ReadOnly Property Price() As Decimal?
      Get
        Dim po As Price? = Item.Price : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property TradeDate() As DateTime
      Get
        Return Item.TradeDate
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"Settlement [{MarketID}] {Time} Price: {Price} TradeDate: {TradeDate}"
    End Function
  End Class
  ''' <summary>
  ''' Same shape as Settlement, but built only from entries tagged HeldSettlement.
  ''' </summary>
  Public Class HeldSettlement
    Inherits Item
    Private ReadOnly Item As MsgContractTradeD2.HeldSettlement
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property Price() As Decimal?
      Get
        Dim po As Price? = Item.Price : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property TradeDate() As DateTime
      Get
        Return Item.TradeDate
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"HeldSettlement [{MarketID}] {Time} Price: {Price} TradeDate: {TradeDate}"
    End Function
  End Class
  ''' <summary>
  ''' An Integer open interest count with the trade date it belongs to.
  ''' </summary>
  Public Class OpenInterest
    Inherits Item
    Private ReadOnly Item As MsgContractTradeD2.OpenInterest
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property OpenInterest() As Integer
      Get
        Return Item.OpenInterest
      End Get
    End Property
    Public ReadOnly Property TradeDate() As DateTime
      Get
        Return Item.TradeDate
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"OpenInterest [{MarketID}] {Time} OpenInterest: {OpenInterest} TradeDate: {TradeDate}"
    End Function
  End Class
  ''' <summary>
  ''' Same fields as OpenInterest, but built only from entries tagged PrevOpenInterest and wrapping
  ''' that entry type.
  ''' </summary>
  Public Class PrevOpenInterest
    Inherits Item
    Private ReadOnly Item As MsgContractTradeD2.PrevOpenInterest
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property OpenInterest() As Integer
      Get
        Return Item.OpenInterest
      End Get
    End Property
    Public ReadOnly Property TradeDate() As DateTime
      Get
        Return Item.TradeDate
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"PrevOpenInterest [{MarketID}] {Time} OpenInterest: {OpenInterest} TradeDate: {TradeDate}"
    End Function
  End Class
  ''' <summary>
  ''' An Integer cleared volume with its trade date.
  ''' </summary>
  Public Class ClearedVolume
    Inherits Item
    Private ReadOnly Item As MsgContractTradeD2.ClearedVolume
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property ClearedVolume() As Integer
      Get
        Return Item.ClearedVolume
      End Get
    End Property
    Public ReadOnly Property TradeDate() As DateTime
      Get
        Return Item.TradeDate
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"ClearedVolume [{MarketID}] {Time} ClearedVolume: {ClearedVolume} TradeDate: {TradeDate}"
    End Function
  End Class
  ''' <summary>
  ''' Price and TradeDate follow the same Nothing-for-missing rule as Settlement.
  ''' </summary>
  Public Class [Open]
    Inherits Item
    Private ReadOnly Item As MsgContractTradeD2.Open
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property Price() As Decimal?
      Get
        Dim po As Price? = Item.Price : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property TradeDate() As DateTime
      Get
        Return Item.TradeDate
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"Open [{MarketID}] {Time} Price: {Price} TradeDate: {TradeDate}"
    End Function
  End Class
  ''' <summary>
  ''' Built only from entries tagged High. Its Price follows the same Nothing-for-missing rule.
  ''' </summary>
  Public Class High
    Inherits Item
    Private ReadOnly Item As MsgContractTradeD2.High
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property Price() As Decimal?
      Get
        Dim po As Price? = Item.Price : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property TradeDate() As DateTime
      Get
        Return Item.TradeDate
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"High [{MarketID}] {Time} Price: {Price} TradeDate: {TradeDate}"
    End Function
  End Class
  ''' <summary>
  ''' Built only from entries tagged Low. Its Price follows the same Nothing-for-missing rule.
  ''' </summary>
  Public Class Low
    Inherits Item
    Private ReadOnly Item As MsgContractTradeD2.Low
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property Price() As Decimal?
      Get
        Dim po As Price? = Item.Price : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property TradeDate() As DateTime
      Get
        Return Item.TradeDate
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"Low [{MarketID}] {Time} Price: {Price} TradeDate: {TradeDate}"
    End Function
  End Class
  ''' <summary>
  ''' Carries a per-market Mode and Flags, which are separate from the event-level Mode copied from
  ''' the message.
  ''' </summary>
  Public Class ExpiryMode
    Inherits Item
    Private ReadOnly Item As MsgContractTradeD2.ExpiryMode
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    Public ReadOnly Property Mode() As MarketMode
      Get
        Return Item.Mode
      End Get
    End Property
    Public ReadOnly Property Flags() As MarketFlags2
      Get
        Return Item.Flags
      End Get
    End Property
    ''' <summary>
    ''' Returned as the Integer held in the entry, not as a DateTime; no conversion is done here.
    ''' </summary>
    Public ReadOnly Property ExpiryDate() As Integer
      Get
        Return Item.ExpiryDate
      End Get
    End Property
    Public ReadOnly Property SecurityGroup() As String
      Get
        Return Item.SecurityGroup
      End Get
    End Property

    Friend Sub New(poItem As MsgContractTradeD2.Item)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      Return $"ExpiryMode [{MarketID}] {Time} Mode: {Mode} Flags: {Flags} ExpiryDate: {ExpiryDate} SecurityGroup: {SecurityGroup}"
    End Function
  End Class
  ''' <summary>
  ''' Full state of one market from a snapshot response: best bid and offer, real bid and offer,
  ''' last trade and last spread trade, totals, settlement and held settlement, open interest,
  ''' previous open interest, cleared volume, open/high/low, mode and flags. Most groups carry their
  ''' own time and trade date.
  ''' </summary>
  Public Class Snapshot
    Inherits Item
    ''' <summary>
    ''' The wrapped market entry from the snapshot's Markets collection.
    ''' </summary>
    Private ReadOnly Item As MsgContractSnapshotResponseD.Market
    Public Overrides ReadOnly Property MarketID() As String
      Get
        Return Item.MarketID
      End Get
    End Property
    Public Overrides ReadOnly Property Time() As DateTime
      Get
        Return Item.Time
      End Get
    End Property
    ''' <summary>
    ''' Reads the entry's best bid fields, so the property names match Quote's even though the
    ''' source fields differ.
    ''' </summary>
    Public ReadOnly Property BidPrice() As Decimal?
      Get
        Dim po As Price? = Item.BestBidPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property BidVolume() As Integer
      Get
        Return Item.BestBidVolume
      End Get
    End Property
    Public ReadOnly Property OfferPrice() As Decimal?
      Get
        Dim po As Price? = Item.BestOfferPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property OfferVolume() As Integer
      Get
        Return Item.BestOfferVolume
      End Get
    End Property
    Public ReadOnly Property BidRealPrice() As Decimal?
      Get
        Dim po As Price? = Item.BidRealPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property BidRealVolume() As Integer
      Get
        Return Item.BidRealVolume
      End Get
    End Property
    Public ReadOnly Property OfferRealPrice() As Decimal?
      Get
        Dim po As Price? = Item.OfferRealPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property OfferRealVolume() As Integer
      Get
        Return Item.OfferRealVolume
      End Get
    End Property
    ''' <summary>
    ''' Nullable, unlike Trade.LastTradePrice, so a snapshot with no last trade shows Nothing rather
    ''' than 0.
    ''' </summary>
    Public ReadOnly Property LastTradePrice() As Decimal?
      Get
        Dim po As Price? = Item.LastTradePrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property LastTradeVolume() As Integer
      Get
        Return Item.LastTradeVolume
      End Get
    End Property
    ''' <summary>
    ''' Kept apart from LastTradePrice and LastTradeVolume, both in the entry and in the printed
    ''' output.
    ''' </summary>
    Public ReadOnly Property LastTradeSpdPrice() As Decimal?
      Get
        Dim po As Price? = Item.LastTradeSpdPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property LastTradeSpdVolume() As Integer
      Get
        Return Item.LastTradeSpdVolume
      End Get
    End Property
    Public ReadOnly Property LastTradeTime() As DateTime
      Get
        Return Item.LastTradeTime
      End Get
    End Property
    Public ReadOnly Property TotalTradedVolume() As Integer
      Get
        Return Item.TotalTradedVolume
      End Get
    End Property
    Public ReadOnly Property TotalTradeCount() As Integer
      Get
        Return Item.TotalTradeCount
      End Get
    End Property
    Public ReadOnly Property SettlementPrice() As Decimal?
      Get
        Dim po As Price? = Item.SettlementPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property SettlementTime() As DateTime
      Get
        Return Item.SettlementTime
      End Get
    End Property
    Public ReadOnly Property SettlementTradeDate() As DateTime
      Get
        Return Item.SettlementTradeDate
      End Get
    End Property
    Public ReadOnly Property SettlementHeldPrice() As Decimal?
      Get
        Dim po As Price? = Item.SettlementHeldPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property SettlementHeldTime() As DateTime
      Get
        Return Item.SettlementHeldTime
      End Get
    End Property
    Public ReadOnly Property SettlementHeldTradeDate() As DateTime
      Get
        Return Item.SettlementHeldTradeDate
      End Get
    End Property
    Public ReadOnly Property OpenInterest() As Integer
      Get
        Return Item.OpenInterest
      End Get
    End Property
    Public ReadOnly Property OpenInterestTime() As DateTime
      Get
        Return Item.OpenInterestTime
      End Get
    End Property
    Public ReadOnly Property OpenInterestTradeDate() As DateTime
      Get
        Return Item.OpenInterestTradeDate
      End Get
    End Property
    Public ReadOnly Property PrevOpenInterest() As Integer
      Get
        Return Item.PrevOpenInterest
      End Get
    End Property
    Public ReadOnly Property PrevOpenInterestTime() As DateTime
      Get
        Return Item.PrevOpenInterestTime
      End Get
    End Property
    Public ReadOnly Property PrevOpenInterestTradeDate() As DateTime
      Get
        Return Item.PrevOpenInterestTradeDate
      End Get
    End Property
    Public ReadOnly Property ClearedVolume() As Integer
      Get
        Return Item.ClearedVolume
      End Get
    End Property
    Public ReadOnly Property ClearedVolumeTime() As DateTime
      Get
        Return Item.ClearedVolumeTime
      End Get
    End Property
    Public ReadOnly Property ClearedVolumeTradeDate() As DateTime
      Get
        Return Item.ClearedVolumeTradeDate
      End Get
    End Property
    Public ReadOnly Property Mode() As MarketMode
      Get
        Return Item.Mode
      End Get
    End Property
    Public ReadOnly Property Flags() As MarketFlags2
      Get
        Return Item.Flags
      End Get
    End Property
    Public ReadOnly Property OpenPrice() As Decimal?
      Get
        Dim po As Price? = Item.OpenPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property HighPrice() As Decimal?
      Get
        Dim po As Price? = Item.HighPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    Public ReadOnly Property LowPrice() As Decimal?
      Get
        Dim po As Price? = Item.LowPrice : Return If(po.HasValue, CType(po.GetValueOrDefault, Decimal), CType(Nothing, Decimal?))
      End Get
    End Property
    ''' <summary>
    ''' Open, high and low share this one time and this one trade date.
    ''' </summary>
    Public ReadOnly Property HighLowTime() As DateTime
      Get
        Return Item.HighLowTime
      End Get
    End Property
    Public ReadOnly Property HighLowTradeDate() As DateTime
      Get
        Return Item.HighLowTradeDate
      End Get
    End Property

    ''' <summary>
    ''' As with the other wrappers, only the reference is stored; reading a property of a Nothing
    ''' entry throws.
    ''' </summary>
    Friend Sub New(poItem As MsgContractSnapshotResponseD.Market)
      Me.Item = poItem
    End Sub

    Public Overrides Function ToString() As String
      ' The interpolated string spans seven source lines, so its line breaks and leading spaces
      ' become part of the output. The item therefore prints as seven indented lines, and the
      ' event's ToString adds one more line break after it.
      Return $"Snapshot [{MarketID}] {Time} Bid: {BidVolume}@{BidPrice} Offer: {OfferVolume}@{OfferPrice} RealBid: {BidRealVolume}@{BidRealPrice} RealOffer: {OfferRealVolume}@{OfferRealPrice}
                TTV: {TotalTradedVolume} TTC: {TotalTradeCount} LastTrade: {LastTradeVolume}@{LastTradePrice} LastTradeSpd: {LastTradeSpdVolume}@{LastTradeSpdPrice}
                Settlement: {SettlementPrice} HeldSettlement: {SettlementHeldPrice}
                OpenInterest: {OpenInterest} PrevOpenInterest: {PrevOpenInterest}
                ClearedVolume: {ClearedVolume}
                Open: {OpenPrice} High: {HighPrice} Low: {LowPrice}
                Mode: {Mode} Flags: {Flags}"
    End Function
  End Class
End Class
