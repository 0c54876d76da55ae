' Encodes, decodes and renders as XML a depth-category response that carries a snapshot of many
' markets for one contract, with the header fields echoed from the request. The binary body has a
' header followed by three per-market passes over the same markets. The second and third passes
' are read only when the message version is above 1 and above 2, so payloads from older senders
' still parse. The Include flags decide which groups of fields each pass holds, and many values
' are sent only when a preceding volume or time is non-zero, so BuildMessageBytes and
' ParseMessageBytes must mirror each other field for field. The nested Market class holds the
' per-market values that both directions fill or read.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class MsgContractSnapshotResponseD
    Inherits Message

    ''' <summary>
    ''' Version written by this class. The parser reads the second market pass only for versions
    ''' above 1 and the third only above 2, so a new version needs its own guarded pass appended
    ''' after the last one in both build and parse.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 3

    ''' <summary>
    ''' Header fields, written in a fixed order by BuildMessageBytes and read back in the same order
    ''' by ParseMessageBytes.
    ''' </summary>
    Public RequestID As String
    Public ExchangeID As String
    Public ContractID As String
    Public ExpiryDate As Integer
    Public StrategyType As StrategyType
    ''' <summary>
    ''' Flag set that selects which per-market field groups appear in the binary and XML forms. The
    ''' sender and receiver must agree on it, because the parser reads it from the header before
    ''' decoding any market.
    ''' </summary>
    Public Include As SnapshotInclude
    Public Result As SnapshotResult

    Public Group As String
    Public Delayed As Boolean

    ''' <summary>
    ''' Keyed by MarketID. The binary passes enumerate Values, so the order of the three passes
    ''' follows this dictionary's enumeration order.
    ''' </summary>
    Public Markets As Dictionary(Of String, Market)

    Public Mode As MarketMode

    Public Sub New()
        MyBase.New(MessageType.ContractSnapshotResponseD, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' The received version is passed to the base together with this class's current version, so
    ''' that MessageVersion can reflect the sender and gate the later parse passes.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())

        MyBase.New(MessageType.ContractSnapshotResponseD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Starts a response from a request by copying its identifying fields and its Include flags, so
    ''' the reply encodes exactly the groups that were asked for. Markets and Mode are not assigned
    ''' here.
    ''' </summary>
    Public Sub New(ByVal poMessage As MsgContractSnapshotRequest)

        MyBase.New(MessageType.ContractSnapshotResponseD, MessageCategory.Depth, mciMessageVersion)

        Me.RequestID = poMessage.RequestID
        Me.ExchangeID = poMessage.ExchangeID
        Me.ContractID = poMessage.ContractID
        Me.ExpiryDate = poMessage.ExpiryDate
        Me.StrategyType = poMessage.StrategyType
        Me.Include = poMessage.Include
        ' Result is given the raw value 1 rather than a named SnapshotResult member.
        Me.Result = 1
        Me.Group = poMessage.Group
        Me.Delayed = poMessage.Delayed

    End Sub

    ''' <summary>
    ''' Converts a non-depth snapshot response into this message, copying tag data, the header
    ''' fields and each market into fresh Market objects.
    ''' </summary>
    <Obsolete("Not needed when all servers are running 4.7.15")>
    Public Sub New(ByVal poMessage As MsgContractSnapshotResponse)

        MyBase.New(MessageType.ContractSnapshotResponseD, MessageCategory.Depth, mciMessageVersion)

        Me.TagDataCopyFrom(poMessage)

        Me.RequestID = poMessage.RequestID
        Me.ExchangeID = poMessage.ExchangeID
        Me.ContractID = poMessage.ContractID
        Me.ExpiryDate = poMessage.ExpiryDate
        Me.StrategyType = poMessage.StrategyType
        Me.Include = poMessage.Include
        Me.Result = poMessage.Result
        Me.Group = poMessage.Group
        Me.Delayed = poMessage.Delayed
        Me.Mode = poMessage.Mode

        ' A new dictionary of new Market objects, so that later edits to this message do not touch
        ' the source response's markets.
        Me.Markets = New Dictionary(Of String, Market)

        ' Copy over markets
        For Each loMarket In poMessage.Markets.Values
            Dim loNewMarket As New Market
            loNewMarket.MarketID = loMarket.MarketID

            loNewMarket.Time = loMarket.Time
            loNewMarket.BestBidPrice = loMarket.BestBidPrice
            loNewMarket.BestBidVolume = loMarket.BestBidVolume
            loNewMarket.BestOfferPrice = loMarket.BestOfferPrice
            loNewMarket.BestOfferVolume = loMarket.BestOfferVolume

            loNewMarket.LastTradePrice = loMarket.LastTradePrice
            loNewMarket.LastTradeVolume = loMarket.LastTradeVolume
            loNewMarket.TotalTradedVolume = loMarket.TotalTradedVolume
            loNewMarket.TotalTradeCount = loMarket.TotalTradeCount

            loNewMarket.SettlementPrice = loMarket.SettlementPrice
            loNewMarket.SettlementTime = loMarket.SettlementTime
            loNewMarket.SettlementTradeDate = loMarket.SettlementTradeDate

            loNewMarket.OpenInterest = loMarket.OpenInterest
            loNewMarket.OpenInterestTime = loMarket.OpenInterestTime
            loNewMarket.OpenInterestTradeDate = loMarket.OpenInterestTradeDate
            loNewMarket.PrevOpenInterest = loMarket.PrevOpenInterest
            loNewMarket.PrevOpenInterestTime = loMarket.PrevOpenInterestTime
            loNewMarket.PrevOpenInterestTradeDate = loMarket.PrevOpenInterestTradeDate

            ' Dictionary.Add throws if two source markets carry the same MarketID.
            Me.Markets.Add(loNewMarket.MarketID, loNewMarket)
        Next


    End Sub

    ''' <summary>
    ''' Defaults for a fresh message. RequestID gets a new upper-case GUID, so each new message has
    ''' its own identifier until a constructor overwrites it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        Me.RequestID = UCase(Guid.NewGuid.ToString)
        Me.ExchangeID = ""
        Me.ContractID = ""
        Me.ExpiryDate = 0
        Me.StrategyType = StrategyType.None
        Me.Include = SnapshotInclude.None
        Me.Result = SnapshotResult.OK
        Me.Markets = New Dictionary(Of String, Market)
        Me.Group = ""
        Me.Delayed = False
        Me.Mode = MarketMode.None

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMS As New MemoryStream
        ' Strings go through the UTF8 encoding, which ParseMessageBytes also uses.
        Dim loBW As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

        WriteShortString(loBW, RequestID)
        WriteShortString(loBW, ExchangeID)
        WriteShortString(loBW, ContractID)

        Write7BitInt(loBW, ExpiryDate)
        ' StrategyType takes a single byte, so its value must fit in one byte.
        WriteInt(loBW, StrategyType, IntSize.Byte)

        Write7BitInt(loBW, Include)
        Write7BitInt(loBW, Result)
        WriteShortString(loBW, Group)
        WriteBoolean(loBW, Delayed)
        WriteInt(loBW, Mode, IntSize.Byte)

        ' Running base for delta-encoding the best bid/offer time. It starts at the default
        ' DateTime (zero ticks) and then holds the previous market's Time, so the parser must
        ' start from the same default and visit markets in the same order.
        Dim dtLast As New DateTime

        ' Count of markets. The parser uses it for all three passes, so every pass must visit
        ' exactly this many markets in the same order.
        Write7BitInt(loBW, Markets.Count)
        For Each loMarket In Markets.Values

            WriteShortString(loBW, loMarket.MarketID)

            ' The full and the prices-only BBO flags produce identical bytes in this first pass.
            ' Only the third pass tells them apart.
            If Include.HasFlag(SnapshotInclude.BestBidOffer) OrElse Include.HasFlag(SnapshotInclude.BestBidOfferPricesOnly) Then

                Write7BitInt(loBW, loMarket.BestBidVolume)
                ' The price is sent only for a positive volume. For a volume of 0 a single zero
                ' value is written and the parser leaves BestBidPrice as Nothing.
                If loMarket.BestBidVolume > 0 Then Write7BitPriceN(loBW, loMarket.BestBidPrice)

                Write7BitInt(loBW, loMarket.BestOfferVolume)
                If loMarket.BestOfferVolume > 0 Then Write7BitPriceN(loBW, loMarket.BestOfferPrice)

                ' Written relative to dtLast. For example, two markets stamped one second apart
                ' cost only the one-second difference for the second market.
                Write7BitDatetime(loBW, loMarket.Time, dtLast)
                dtLast = loMarket.Time

            End If

            If Include.HasFlag(SnapshotInclude.LastTrade) OrElse Include.HasFlag(SnapshotInclude.LastTradePricesOnly) Then

                Write7BitInt(loBW, loMarket.LastTradeVolume)
                If loMarket.LastTradeVolume > 0 Then Write7BitPriceN(loBW, loMarket.LastTradePrice)

            End If

            If Include.HasFlag(SnapshotInclude.TotalTradeVolume) Then
                Write7BitInt(loBW, loMarket.TotalTradedVolume)
                Write7BitInt(loBW, loMarket.TotalTradeCount)
            End If

            If Include.HasFlag(SnapshotInclude.Settlement) OrElse Include.HasFlag(SnapshotInclude.SettlementPricesOnly) Then

                ' The settlement time is written absolutely. A zero-ticks time marks the
                ' settlement as absent, and then neither the price nor the trade date follows.
                Write7BitDatetime(loBW, loMarket.SettlementTime)

                If loMarket.SettlementTime.Ticks > 0 Then
                    Write7BitPriceN(loBW, loMarket.SettlementPrice)
                    ' The trade date is encoded relative to its own settlement time, not to the
                    ' running dtLast.
                    Write7BitDatetime(loBW, loMarket.SettlementTradeDate, loMarket.SettlementTime)
                End If

            End If

            If Include.HasFlag(SnapshotInclude.OpenInterest) Then
                ' Same pattern as settlement: a zero-ticks time means no open interest value or
                ' trade date follows.
                Write7BitDatetime(loBW, loMarket.OpenInterestTime)

                If loMarket.OpenInterestTime.Ticks > 0 Then
                    Write7BitInt(loBW, loMarket.OpenInterest)
                    Write7BitDatetime(loBW, loMarket.OpenInterestTradeDate, loMarket.OpenInterestTime)
                End If


                ' The previous open interest time is written relative to the current open interest
                ' time, even when that time is zero ticks, and it is sent whenever the
                ' OpenInterest flag is set.
                Write7BitDatetime(loBW, loMarket.PrevOpenInterestTime, loMarket.OpenInterestTime)

                If loMarket.PrevOpenInterestTime.Ticks > 0 Then
                    Write7BitInt(loBW, loMarket.PrevOpenInterest)
                    Write7BitDatetime(loBW, loMarket.PrevOpenInterestTradeDate, loMarket.PrevOpenInterestTime)
                End If
            End If

        Next

        ' The second pass holds fields added with version 2. It follows the whole first pass, so a
        ' version-1 reader stops before it and ignores it.
        For Each loMarket In Markets.Values

            If Include.HasFlag(SnapshotInclude.ClearedVolume) Then

                Write7BitDatetime(loBW, loMarket.ClearedVolumeTime)

                If loMarket.ClearedVolumeTime.Ticks > 0 Then
                    Write7BitInt(loBW, loMarket.ClearedVolume)
                    Write7BitDatetime(loBW, loMarket.ClearedVolumeTradeDate, loMarket.ClearedVolumeTime)
                End If

            End If

            If Include.HasFlag(SnapshotInclude.MarketModeFlags) Then
                ' Mode and Flags are written as variable-length integers, not as a single byte
                ' like the header Mode.
                Write7BitInt(loBW, loMarket.Mode)
                Write7BitInt(loBW, loMarket.Flags)
            End If

            If Include.HasFlag(SnapshotInclude.HighLow) Then

                ' A zero-ticks HighLowTime means the open, high and low prices and the trade date
                ' are not sent.
                Write7BitDatetime(loBW, loMarket.HighLowTime)

                If loMarket.HighLowTime.Ticks > 0 Then
                    Write7BitPriceN(loBW, loMarket.OpenPrice)
                    Write7BitPriceN(loBW, loMarket.HighPrice)
                    Write7BitPriceN(loBW, loMarket.LowPrice)
                    Write7BitDatetime(loBW, loMarket.HighLowTradeDate, loMarket.HighLowTime)
                End If

            End If

        Next

        ' The third pass holds fields added with version 3, read only when MessageVersion is above
        ' 2.
        For Each loMarket In Markets.Values

            ' Only the full BestBidOffer flag sends the real bid/offer values.
            ' BestBidOfferPricesOnly skips them, unlike in the first pass.
            If Include.HasFlag(SnapshotInclude.BestBidOffer) Then

                Write7BitInt(loBW, loMarket.BidRealVolume)
                If loMarket.BidRealVolume > 0 Then Write7BitPriceN(loBW, loMarket.BidRealPrice)

                Write7BitInt(loBW, loMarket.OfferRealVolume)
                If loMarket.OfferRealVolume > 0 Then Write7BitPriceN(loBW, loMarket.OfferRealPrice)

            End If

            ' Held settlement values follow only for the full Settlement flag, not for
            ' SettlementPricesOnly.
            If Include.HasFlag(SnapshotInclude.Settlement) Then

                Write7BitDatetime(loBW, loMarket.SettlementHeldTime)

                If loMarket.SettlementHeldTime.Ticks > 0 Then
                    Write7BitPriceN(loBW, loMarket.SettlementHeldPrice)
                    Write7BitDatetime(loBW, loMarket.SettlementHeldTradeDate, loMarket.SettlementHeldTime)
                End If

            End If

            If Include.HasFlag(SnapshotInclude.LastTrade) Then

                ' LastTradeTime is written absolutely and always sent under this flag. The
                ' spread-trade price is gated on a positive spread volume.
                Write7BitDatetime(loBW, loMarket.LastTradeTime)
                Write7BitInt(loBW, loMarket.LastTradeSpdVolume)
                If loMarket.LastTradeSpdVolume > 0 Then Write7BitPriceN(loBW, loMarket.LastTradeSpdPrice)

            End If

        Next

        Return loMS.ToArray

    End Function

    ''' <summary>
    ''' Decodes the layout produced by BuildMessageBytes. The first pass is always read, and the
    ''' second and third passes are read only when MessageVersion is above 1 and above 2. Fields the
    ''' sender did not include keep the defaults of a new Market.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMS As New MemoryStream(pbData)
        Dim loBR As New BinaryReader(loMS, System.Text.Encoding.UTF8)

        ' Replaces any existing markets, so parsing never merges with earlier contents.
        Me.Markets = New Dictionary(Of String, Market)

        RequestID = ReadShortString(loBR)
        ExchangeID = ReadShortString(loBR)
        ContractID = ReadShortString(loBR)
        ExpiryDate = Read7BitInt(loBR)
        ' The single StrategyType byte and the later single Mode byte must match the sizes used by
        ' the writer.
        StrategyType = ReadInt(loBR, IntSize.Byte)

        Include = Read7BitInt(loBR)
        Result = Read7BitInt(loBR)
        Group = ReadShortString(loBR)
        Delayed = ReadBoolean(loBR)
        Mode = ReadInt(loBR, IntSize.Byte)

        ' Mirrors the writer's dtLast: it starts at zero ticks and is updated after each market's
        ' Time, so times decode correctly only when markets are read in order.
        Dim dtLast As New DateTime

        ' Keeps the arrival order so the later passes can pair their data with markets by index,
        ' matching the writer's order of enumeration.
        Dim llstMarkets As New List(Of Market)

        Dim liCount As Integer = Read7BitInt(loBR)
        For i = 0 To liCount - 1

            Dim loMarket As New Market
            loMarket.MarketID = ReadShortString(loBR)
            ' A repeated MarketID in the payload makes Dictionary.Add throw and stops the parse.
            Markets.Add(loMarket.MarketID, loMarket)
            llstMarkets.Add(loMarket)

            If Include.HasFlag(SnapshotInclude.BestBidOffer) OrElse Include.HasFlag(SnapshotInclude.BestBidOfferPricesOnly) Then

                loMarket.BestBidVolume = Read7BitInt(loBR)
                ' When the volume is 0 or negative no price was sent, so BestBidPrice stays
                ' Nothing.
                If loMarket.BestBidVolume > 0 Then loMarket.BestBidPrice = Read7BitPriceN(loBR)

                loMarket.BestOfferVolume = Read7BitInt(loBR)
                If loMarket.BestOfferVolume > 0 Then loMarket.BestOfferPrice = Read7BitPriceN(loBR)

                loMarket.Time = Read7BitDatetime(loBR, dtLast)
                dtLast = loMarket.Time

            End If

            If Include.HasFlag(SnapshotInclude.LastTrade) OrElse Include.HasFlag(SnapshotInclude.LastTradePricesOnly) Then

                loMarket.LastTradeVolume = Read7BitInt(loBR)
                If loMarket.LastTradeVolume > 0 Then loMarket.LastTradePrice = Read7BitPriceN(loBR)

            End If

            If Include.HasFlag(SnapshotInclude.TotalTradeVolume) Then
                loMarket.TotalTradedVolume = Read7BitInt(loBR)
                loMarket.TotalTradeCount = Read7BitInt(loBR)
            End If

            If Include.HasFlag(SnapshotInclude.Settlement) OrElse Include.HasFlag(SnapshotInclude.SettlementPricesOnly) Then

                ' Read absolutely, as written. A zero-ticks time means the price and trade date
                ' were not sent and stay at their defaults.
                loMarket.SettlementTime = Read7BitDatetime(loBR)

                If loMarket.SettlementTime.Ticks > 0 Then
                    loMarket.SettlementPrice = Read7BitPriceN(loBR)
                    loMarket.SettlementTradeDate = Read7BitDatetime(loBR, loMarket.SettlementTime)
                End If

            End If

            If Include.HasFlag(SnapshotInclude.OpenInterest) Then

                loMarket.OpenInterestTime = Read7BitDatetime(loBR)
                If loMarket.OpenInterestTime.Ticks > 0 Then
                    loMarket.OpenInterest = Read7BitInt(loBR)
                    loMarket.OpenInterestTradeDate = Read7BitDatetime(loBR, loMarket.OpenInterestTime)
                End If

                ' Decoded relative to OpenInterestTime, which is zero ticks when no open interest
                ' time was sent, matching the writer.
                loMarket.PrevOpenInterestTime = Read7BitDatetime(loBR, loMarket.OpenInterestTime)

                If loMarket.PrevOpenInterestTime.Ticks > 0 Then
                    loMarket.PrevOpenInterest = Read7BitInt(loBR)
                    loMarket.PrevOpenInterestTradeDate = Read7BitDatetime(loBR, loMarket.PrevOpenInterestTime)
                End If
            End If

        Next

        ' A version-1 payload ends after the first pass, so cleared volume, mode/flags and
        ' high/low stay at their defaults.
        If Me.MessageVersion > 1 Then

            For i = 0 To liCount - 1

                ' The index into llstMarkets ties this pass's data to the market read in the same
                ' position of the first pass.
                Dim loMarket = llstMarkets(i)

                If Include.HasFlag(SnapshotInclude.ClearedVolume) Then

                    loMarket.ClearedVolumeTime = Read7BitDatetime(loBR)
                    If loMarket.ClearedVolumeTime.Ticks > 0 Then
                        loMarket.ClearedVolume = Read7BitInt(loBR)
                        loMarket.ClearedVolumeTradeDate = Read7BitDatetime(loBR, loMarket.ClearedVolumeTime)
                    End If

                End If

                If Include.HasFlag(SnapshotInclude.MarketModeFlags) Then
                    loMarket.Mode = Read7BitInt(loBR)
                    loMarket.Flags = Read7BitInt(loBR)
                End If

                If Include.HasFlag(SnapshotInclude.HighLow) Then

                    loMarket.HighLowTime = Read7BitDatetime(loBR)
                    If loMarket.HighLowTime.Ticks > 0 Then
                        loMarket.OpenPrice = Read7BitPriceN(loBR)
                        loMarket.HighPrice = Read7BitPriceN(loBR)
                        loMarket.LowPrice = Read7BitPriceN(loBR)
                        loMarket.HighLowTradeDate = Read7BitDatetime(loBR, loMarket.HighLowTime)
                    End If

                End If

            Next
        End If

        ' A version-2 or older payload has no third pass, so the real bid/offer, held settlement
        ' and spread trade fields stay at their defaults.
        If Me.MessageVersion > 2 Then

            For i = 0 To liCount - 1

                Dim loMarket = llstMarkets(i)

                ' Gated only on the full BestBidOffer flag, exactly as the writer's third pass.
                If Include.HasFlag(SnapshotInclude.BestBidOffer) Then

                    loMarket.BidRealVolume = Read7BitInt(loBR)
                    If loMarket.BidRealVolume > 0 Then loMarket.BidRealPrice = Read7BitPriceN(loBR)

                    loMarket.OfferRealVolume = Read7BitInt(loBR)
                    If loMarket.OfferRealVolume > 0 Then loMarket.OfferRealPrice = Read7BitPriceN(loBR)

                End If

                If Include.HasFlag(SnapshotInclude.Settlement) Then

                    loMarket.SettlementHeldTime = Read7BitDatetime(loBR)

                    If loMarket.SettlementHeldTime.Ticks > 0 Then
                        loMarket.SettlementHeldPrice = Read7BitPriceN(loBR)
                        loMarket.SettlementHeldTradeDate = Read7BitDatetime(loBR, loMarket.SettlementHeldTime)
                    End If

                End If

                If Include.HasFlag(SnapshotInclude.LastTrade) Then
                    ' LastTradeTime comes before the spread volume, and the spread price is read
                    ' only for a positive spread volume.
                    loMarket.LastTradeTime = Read7BitDatetime(loBR)
                    loMarket.LastTradeSpdVolume = Read7BitInt(loBR)
                    If loMarket.LastTradeSpdVolume > 0 Then loMarket.LastTradeSpdPrice = Read7BitPriceN(loBR)
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Renders the message as an attribute-only XML element named after the message type, with one
    ''' Market child element per market.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As New XmlDocument

        Dim loTopNode As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loTopNode)

        XMLUtil.SaveAttribute(loTopNode, "RequestID", RequestID)
        XMLUtil.SaveAttribute(loTopNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loTopNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loTopNode, "Group", Group)
        XMLUtil.SaveAttribute(loTopNode, "Delayed", Delayed)
        XMLUtil.SaveAttribute(loTopNode, "ExpiryDate", ExpiryDate)
        XMLUtil.SaveAttribute(loTopNode, "StrategyType", StrategyType)
        XMLUtil.SaveAttribute(loTopNode, "Include", Include.ToString)
        XMLUtil.SaveAttribute(loTopNode, "Result", Result.ToString)
        XMLUtil.SaveAttribute(loTopNode, "Mode", Mode.ToString)

        For Each loMarket In Markets.Values

            Dim loMarketNode As XmlNode = loXMLDoc.CreateNode(XmlNodeType.Element, "Market", "")
            loTopNode.AppendChild(loMarketNode)
            XMLUtil.SaveAttribute(loMarketNode, "MarketID", loMarket.MarketID)

            ' Unlike the binary form, the XML writes every field of a selected group whether or
            ' not its volume or time is zero.
            If Include.HasFlag(SnapshotInclude.BestBidOffer) OrElse Include.HasFlag(SnapshotInclude.BestBidOfferPricesOnly) Then
                XMLUtil.SaveAttribute(loMarketNode, "Time", loMarket.Time)
                XMLUtil.SaveAttribute(loMarketNode, "BestBidPrice", loMarket.BestBidPrice)
                XMLUtil.SaveAttribute(loMarketNode, "BestBidVolume", loMarket.BestBidVolume)
                XMLUtil.SaveAttribute(loMarketNode, "BestOfferPrice", loMarket.BestOfferPrice)
                XMLUtil.SaveAttribute(loMarketNode, "BestOfferVolume", loMarket.BestOfferVolume)
            End If

            ' Under the full BestBidOffer flag this block adds the real bid/offer attributes and
            ' passes Time to SaveAttribute a second time.
            If Include.HasFlag(SnapshotInclude.BestBidOffer) Then
                XMLUtil.SaveAttribute(loMarketNode, "Time", loMarket.Time)
                XMLUtil.SaveAttribute(loMarketNode, "BidRealPrice", loMarket.BidRealPrice)
                XMLUtil.SaveAttribute(loMarketNode, "BidRealVolume", loMarket.BidRealVolume)
                XMLUtil.SaveAttribute(loMarketNode, "OfferRealPrice", loMarket.OfferRealPrice)
                XMLUtil.SaveAttribute(loMarketNode, "OfferRealVolume", loMarket.OfferRealVolume)
            End If

            ' The prices-only last trade flag also emits LastTradeTime and the spread-trade
            ' fields, which the binary form carries only under the full LastTrade flag.
            If Include.HasFlag(SnapshotInclude.LastTrade) OrElse Include.HasFlag(SnapshotInclude.LastTradePricesOnly) Then
                XMLUtil.SaveAttribute(loMarketNode, "LastTradeTime", loMarket.LastTradeTime)
                XMLUtil.SaveAttribute(loMarketNode, "LastTradePrice", loMarket.LastTradePrice)
                XMLUtil.SaveAttribute(loMarketNode, "LastTradeVolume", loMarket.LastTradeVolume)
                XMLUtil.SaveAttribute(loMarketNode, "LastTradeSpdPrice", loMarket.LastTradeSpdPrice)
                XMLUtil.SaveAttribute(loMarketNode, "LastTradeSpdVolume", loMarket.LastTradeSpdVolume)
            End If

            If Include.HasFlag(SnapshotInclude.TotalTradeVolume) Then
                XMLUtil.SaveAttribute(loMarketNode, "TotalTradedVolume", loMarket.TotalTradedVolume)
                XMLUtil.SaveAttribute(loMarketNode, "TotalTradeCount", loMarket.TotalTradeCount)
            End If

            ' Held settlement attributes appear here even under SettlementPricesOnly, while the
            ' binary form sends them only under the full Settlement flag.
            If Include.HasFlag(SnapshotInclude.Settlement) OrElse Include.HasFlag(SnapshotInclude.SettlementPricesOnly) Then
                XMLUtil.SaveAttribute(loMarketNode, "SettlementPrice", loMarket.SettlementPrice)
                XMLUtil.SaveAttribute(loMarketNode, "SettlementTime", loMarket.SettlementTime)
                XMLUtil.SaveAttribute(loMarketNode, "SettlementTradeDate", loMarket.SettlementTradeDate)
                XMLUtil.SaveAttribute(loMarketNode, "SettlementHeldPrice", loMarket.SettlementHeldPrice)
                XMLUtil.SaveAttribute(loMarketNode, "SettlementHeldTime", loMarket.SettlementHeldTime)
                XMLUtil.SaveAttribute(loMarketNode, "SettlementHeldTradeDate", loMarket.SettlementHeldTradeDate)
            End If

            If Include.HasFlag(SnapshotInclude.OpenInterest) Then
                XMLUtil.SaveAttribute(loMarketNode, "OpenInterest", loMarket.OpenInterest)
                XMLUtil.SaveAttribute(loMarketNode, "OpenInterestTime", loMarket.OpenInterestTime)
                XMLUtil.SaveAttribute(loMarketNode, "OpenInterestTradeDate", loMarket.OpenInterestTradeDate)
                XMLUtil.SaveAttribute(loMarketNode, "PrevOpenInterest", loMarket.PrevOpenInterest)
                XMLUtil.SaveAttribute(loMarketNode, "PrevOpenInterestTime", loMarket.PrevOpenInterestTime)
                XMLUtil.SaveAttribute(loMarketNode, "PrevOpenInterestTradeDate", loMarket.PrevOpenInterestTradeDate)
            End If

            If Include.HasFlag(SnapshotInclude.ClearedVolume) Then
                XMLUtil.SaveAttribute(loMarketNode, "ClearedVolume", loMarket.ClearedVolume)
                XMLUtil.SaveAttribute(loMarketNode, "ClearedVolumeTime", loMarket.ClearedVolumeTime)
                XMLUtil.SaveAttribute(loMarketNode, "ClearedVolumeTradeDate", loMarket.ClearedVolumeTradeDate)
            End If

            If Include.HasFlag(SnapshotInclude.MarketModeFlags) Then
                XMLUtil.SaveAttribute(loMarketNode, "Mode", loMarket.Mode)
                XMLUtil.SaveAttribute(loMarketNode, "Flags", loMarket.Flags)
            End If

            If Include.HasFlag(SnapshotInclude.HighLow) Then
                XMLUtil.SaveAttribute(loMarketNode, "OpenPrice", loMarket.OpenPrice)
                XMLUtil.SaveAttribute(loMarketNode, "HighPrice", loMarket.HighPrice)
                XMLUtil.SaveAttribute(loMarketNode, "LowPrice", loMarket.LowPrice)
                XMLUtil.SaveAttribute(loMarketNode, "HighLowTime", loMarket.HighLowTime)
                XMLUtil.SaveAttribute(loMarketNode, "HighLowTradeDate", loMarket.HighLowTradeDate)

            End If

        Next

        ' Returns only the top element's markup, with no XML declaration.
        Return loTopNode.OuterXml

    End Function

    ''' <summary>
    ''' Per-market values. After parsing, prices that were not sent stay Nothing and times that were
    ''' not sent stay at zero ticks, which is the same test the codec uses to mark a group as
    ''' absent.
    ''' </summary>
    Public Class Market

        Public MarketID As String

        ' Best Bid Offer
        Public Time As DateTime
        ''' <summary>
        ''' Nothing after parsing when BestBidVolume is not positive, because the price is then not
        ''' on the wire.
        ''' </summary>
        Public BestBidPrice As Price?
        Public BestBidVolume As Integer
        Public BestOfferPrice As Price?
        Public BestOfferVolume As Integer
        ''' <summary>
        ''' Real bid/offer values travel only in the third pass and only under the full BestBidOffer
        ''' flag.
        ''' </summary>
        Public BidRealPrice As Price?
        Public BidRealVolume As Integer
        Public OfferRealPrice As Price?
        Public OfferRealVolume As Integer

        ' Last trade
        Public LastTradePrice As Price?
        Public LastTradeVolume As Integer
        ''' <summary>
        ''' Spread-trade values travel only in the third pass and only under the full LastTrade
        ''' flag.
        ''' </summary>
        Public LastTradeSpdPrice As Price?
        Public LastTradeSpdVolume As Integer
        Public LastTradeTime As DateTime

        ' Totals
        Public TotalTradedVolume As Integer
        Public TotalTradeCount As Integer

        ' Settlement Prices
        Public SettlementPrice As Price?
        ''' <summary>
        ''' Zero ticks marks the settlement as absent, and then neither SettlementPrice nor
        ''' SettlementTradeDate is encoded.
        ''' </summary>
        Public SettlementTime As DateTime
        Public SettlementTradeDate As DateTime
        Public SettlementHeldPrice As Price?
        ''' <summary>
        ''' Held settlement values travel only in the third pass. Zero ticks here suppresses the
        ''' held price and trade date.
        ''' </summary>
        Public SettlementHeldTime As DateTime
        Public SettlementHeldTradeDate As DateTime

        ' Open interest
        Public OpenInterest As Integer
        ''' <summary>
        ''' Zero ticks suppresses OpenInterest and its trade date. The time is also the base for
        ''' encoding PrevOpenInterestTime.
        ''' </summary>
        Public OpenInterestTime As DateTime
        Public OpenInterestTradeDate As DateTime
        Public PrevOpenInterest As Integer
        Public PrevOpenInterestTime As DateTime
        Public PrevOpenInterestTradeDate As DateTime

        ' Cleared Volume
        Public ClearedVolume As Integer
        ''' <summary>
        ''' Second pass only, under the ClearedVolume flag. Zero ticks suppresses the volume and
        ''' trade date.
        ''' </summary>
        Public ClearedVolumeTime As DateTime
        Public ClearedVolumeTradeDate As DateTime

        ' Market Mode & Flags
        Public Mode As MarketMode
        Public Flags As MarketFlags2

        ' High, Low & Open prices
        Public OpenPrice As Price?
        Public HighPrice As Price?
        Public LowPrice As Price?
        ''' <summary>
        ''' Zero ticks suppresses the open, high and low prices and the trade date in the second
        ''' pass.
        ''' </summary>
        Public HighLowTime As DateTime
        Public HighLowTradeDate As DateTime

    End Class

End Class
