Imports System.IO
Imports T4.Messages.FIXUtil
Imports System.Xml
Imports System.Text

''' <summary>
''' Keeps every value as the raw text taken from or destined for the wire; nothing here converts
''' prices, sizes or times to numbers.
''' </summary>
Public Class MsgFIXMarketDataIncremental
    Inherits MsgFIXBase

    ''' <summary>
    ''' Creates an empty message with its type and Depth category fixed; fields are filled
    ''' afterwards by assignment or through ParseTag.
    ''' </summary>
    Public Sub New ()
        MyBase.New (Messages.MessageType.FIXMarketDataIncremental, Messages.MessageCategory.Depth)
    End Sub

    Public Sub New (piMessageVersion As Short, pbData As Byte ())
        MyBase.New (Messages.MessageType.FIXMarketDataIncremental, Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Puts the message into its empty state: strings become "" and each group list is replaced by
    ''' a new empty GroupList, so the builders can take Count and iterate without meeting Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Resets the fields owned by MsgFIXBase before the ones declared in this class.
        BaseInitMessageData ()

        ' Replacing the lists instead of clearing them also drops any entries, and their nested
        ' InstrumentLegs, held from earlier use of the object.
        MDEntries = New GroupList (Of FIXMDEntry)
        OrderIDEntries = New GroupList (Of FIXMDOrderIDEntry)
        MDReqID = ""
        TradeDate = ""
        MDReportCode = ""
        MDReportName = ""
        MDReportVersion = ""
        MDReportFragmentNo = ""
        MDReportLastFragment = ""
        MDEntryTradeType = ""
        MarketSegmentID = ""
        TransactTime = ""
        MatchEventIndicator = ""
        MaturityExchangeRateDate = ""
        ' Parties needs the same reset because the Eurex layouts read Parties.Count on every
        ' entry.
        Parties = New GroupList (Of FIXParty)

    End Sub

    ''' <summary>
    ''' Serializes the message as base output, then the dialect body chosen by MessageVersion, then
    ''' ASCII bytes. In each dialect the order of AddTag calls is the wire order. Group counts (268,
    ''' 453, 10010) come from the live list sizes just before their items, so adding or removing
    ''' entries cannot leave a count out of step. A MessageVersion that matches no Case yields only
    ''' the base part.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loSB As New StringBuilder

        ' The base tags lead the buffer and every dialect appends after them.
        loSB.Append (BaseBuildMessage)

        ' The stored Short version is cast to the enum; versions listed under one Case share an
        ' identical layout.
        Select Case CType (MessageVersion, FixMessageVersion)
            ' ICE is the only layout that writes DeleteReason (285), TimeInForce (59), OrdType
            ' (40), OrderState, SequenceId, ImpliedIndicator and TotalVolumeTraded.
            Case FixMessageVersion.ICE
                AddTag (loSB, "262", MDReqID, False)
                ' The count precedes the items: with three MDEntries this emits 268 with "3", then
                ' three blocks running from 279 to 58.
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "285", loItem.DeleteReason, True)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "55", loItem.Symbol, False)
                    AddTag (loSB, "270", loItem.MDEntryPx, False)
                    AddTag (loSB, "271", loItem.MDEntrySize, False)
                    AddTag (loSB, "272", loItem.MDEntryDate, False)
                    AddTag (loSB, "273", loItem.MDEntryTime, False)
                    AddTag (loSB, "59", loItem.TimeInForce, False)
                    AddTag (loSB, "37", loItem.OrderID, False)
                    AddTag (loSB, "40", loItem.OrdType, False)
                    AddTag (loSB, "418", loItem.TradeType, False)
                    AddTag (loSB, "9175", loItem.OrderState, False)
                    AddTag (loSB, "9141", loItem.SequenceId, False)
                    AddTag (loSB, "9003", loItem.ImpliedIndicator, True)
                    AddTag (loSB, "387", loItem.TotalVolumeTraded, False)
                    AddTag (loSB, "58", loItem.Text, True)
                Next
            ' CME_FIXFAST writes TradeDate once at message level, which matches the CME_FIXFAST
            ' branch for tag 75 in ParseTag; LME writes tag 75 per entry instead.
            Case FixMessageVersion.CME_FIXFAST
                AddTag (loSB, "75", TradeDate, False)
                ' No MDReqID here; the message starts its body with tag 75 and the entry count.
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "286", loItem.OpenCloseSettleFlag, False)
                    AddTag (loSB, "83", loItem.RptSeq, False)
                    AddTag (loSB, "276", loItem.QuoteCondition, False)
                    AddTag (loSB, "277", loItem.TradeCondition, False)
                    AddTag (loSB, "1023", loItem.MDPriceLevel, False)
                    AddTag (loSB, "273", loItem.MDEntryTime, False)
                    AddTag (loSB, "271", loItem.MDEntrySize, False)
                    AddTag (loSB, "270", loItem.MDEntryPx, False)
                    AddTag (loSB, "346", loItem.NumberOfOrders, False)
                    AddTag (loSB, "48", loItem.SecurityID, False)
                    AddTag (loSB, "22", loItem.SecurityIDSource, False)
                    AddTag (loSB, "336", loItem.TradingSessionID, False)
                    AddTag (loSB, "274", loItem.TickDirection, False)
                    AddTag (loSB, "451", loItem.NetChgPrevDay, False)
                    AddTag (loSB, "1020", loItem.TradeVolume, False)
                    AddTag (loSB, "1070", loItem.MDQuoteType, False)
                    AddTag (loSB, "5797", loItem.AggressorSide, False)
                    AddTag (loSB, "5799", loItem.MatchEventIndicator, False)
                    AddTag (loSB, "64", loItem.SettlDate, False)
                    AddTag (loSB, "5790", loItem.FixingBracket, False)
                    AddTag (loSB, "1003", loItem.TradeID, False)
                    AddTag (loSB, "37", loItem.OrderID, False)
                Next
            ' LME is the only layout here with a nested group: each entry carries an
            ' InstrumentLegs count and its legs, and report-level tags follow once all entries are
            ' written.
            Case FixMessageVersion.LME
                AddTag (loSB, "262", MDReqID, False)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "10054", loItem.MDEntryTASPxType, False)
                    AddTag (loSB, "55", loItem.Symbol, False)
                    AddTag (loSB, "461", loItem.CFICode, False)
                    ' This count covers only the current entry's legs; an entry with no legs
                    ' passes "0" and writes no leg tags.
                    AddTag (loSB, "10010", loItem.InstrumentLegs.Count.ToString, True)
                    ' Leg tags keep the order 10004, 10000, 541, 10001 for every leg.
                    For Each loInstrumentLeg In loItem.InstrumentLegs
                        AddTag (loSB, "10004", loInstrumentLeg.PromptType, False)
                        AddTag (loSB, "10000", loInstrumentLeg.MaturityRollingPrompt, True)
                        AddTag (loSB, "541", loInstrumentLeg.MaturityDate, True)
                        AddTag (loSB, "10001", loInstrumentLeg.MaturityAveragePrompt, True)
                    Next
                    AddTag (loSB, "202", loItem.StrikePrice, True)
                    AddTag (loSB, "270", loItem.MDEntryPx, False)
                    AddTag (loSB, "5474", loItem.AbbreviatedPrice, False)
                    AddTag (loSB, "10013", loItem.MDEntryPxType, False)
                    AddTag (loSB, "15", loItem.Currency, False)
                    AddTag (loSB, "10029", loItem.MDEntryPriceDifferential, False)
                    AddTag (loSB, "10036", loItem.MDEntryPremium, False)
                    AddTag (loSB, "10039", loItem.MDEntryMarketMakerID, False)
                    AddTag (loSB, "10044", loItem.WithDrawn, True)
                    AddTag (loSB, "271", loItem.MDEntrySize, False)
                    AddTag (loSB, "272", loItem.MDEntryDate, False)
                    AddTag (loSB, "273", loItem.MDEntryTime, False)
                    AddTag (loSB, "277", loItem.TradeCondition, False)
                    AddTag (loSB, "7555", loItem.TradeSeqNoSeries, False)
                    AddTag (loSB, "7554", loItem.TradeSeqNo, False)
                    AddTag (loSB, "75", loItem.TradeDate, False)
                    AddTag (loSB, "10040", loItem.TradeTime, False)
                    AddTag (loSB, "574", loItem.MatchType, False)
                    AddTag (loSB, "10037", loItem.MDEntrySession, False)
                    AddTag (loSB, "10035", loItem.MDSource, False)
                    AddTag (loSB, "290", loItem.MDEntryPositionNo, True)
                Next
                ' These report tags come after the entry loop; ParseTag stores 10030 to 10034 and
                ' 10038 at message level wherever they appear.
                AddTag (loSB, "10030", MDReportCode, False)
                AddTag (loSB, "10031", MDReportName, False)
                AddTag (loSB, "10032", MDReportVersion, False)
                AddTag (loSB, "10033", MDReportFragmentNo, False)
                AddTag (loSB, "10034", MDReportLastFragment, False)
                ' ParseTag in this class has no case for 212 or 213; the length tag is written
                ' immediately before the data tag.
                AddTag (loSB, "212", XMLDataLen, False)
                AddTag (loSB, "213", XMLData, False)
                AddTag (loSB, "10038", MDEntryTradeType, False)
                AddTag (loSB, "10043", MaturityExchangeRateDate, True)
            ' NADEX has the smallest entry block: action, type, entry ID, symbol, price, size and
            ' position.
            Case FixMessageVersion.NADEX
                AddTag (loSB, "262", MDReqID, False)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "278", loItem.MDEntryID, False)
                    AddTag (loSB, "55", loItem.Symbol, False)
                    AddTag (loSB, "270", loItem.MDEntryPx, False)
                    AddTag (loSB, "271", loItem.MDEntrySize, False)
                    AddTag (loSB, "290", loItem.MDEntryPositionNo, False)
                Next
            ' DALLEDEX layout. Unlike the other dialects, 262 is passed with True here.
            Case FixMessageVersion.T4
                AddTag (loSB, "262", MDReqID, True)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                ' In this layout only MDUpdateAction, MDEntryType and MDPriceLevel are passed
                ' False; every other entry tag is passed True.
                For Each loItem In MDEntries
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "83", loItem.RptSeq, True)
                    AddTag (loSB, "1023", loItem.MDPriceLevel, False)
                    AddTag (loSB, "273", loItem.MDEntryTime, True)
                    AddTag (loSB, "271", loItem.MDEntrySize, True)
                    AddTag (loSB, "270", loItem.MDEntryPx, True)
                    AddTag (loSB, "55", loItem.Symbol, True)
                    ' MDMkt (275) is written by this layout alone.
                    AddTag (loSB, "275", loItem.MDMkt, True)
                    AddTag (loSB, "48", loItem.SecurityID, True)
                    AddTag (loSB, "274", loItem.TickDirection, True)
                    AddTag (loSB, "1020", loItem.TradeVolume, True)
                    AddTag (loSB, "58", loItem.Text, True)
                    AddTag (loSB, "326", loItem.SecurityTradingStatus, True)
                Next
            ' The first Eurex layout: MarketSegmentID once ahead of the group, then per entry four
            ' identifying tags passed False and every later tag passed True.
            Case FixMessageVersion.EurexEDS,
                 FixMessageVersion.EurexEMDI,
                 FixMessageVersion.EurexEMDI25
                AddTag (loSB, "1300", MarketSegmentID, False)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "48", loItem.SecurityID, False)
                    AddTag (loSB, "22", loItem.SecurityIDSource, False)
                    AddTag (loSB, "1021", loItem.MDBookType, True)
                    AddTag (loSB, "1173", loItem.MDSubBookType, True)
                    AddTag (loSB, "270", loItem.MDEntryPx, True)
                    AddTag (loSB, "271", loItem.MDEntrySize, True)
                    AddTag (loSB, "346", loItem.NumberOfOrders, True)
                    AddTag (loSB, "1023", loItem.MDPriceLevel, True)
                    AddTag (loSB, "273", loItem.MDEntryTime, True)
                    AddTag (loSB, "828", loItem.TradeType, True)
                    AddTag (loSB, "1020", loItem.TradeVolume, True)
                    AddTag (loSB, "277", loItem.TradeCondition, True)
                    AddTag (loSB, "28819", loItem.MDGapIndicator, True)
                    AddTag (loSB, "28820", loItem.AggressorTimestamp, True)
                    ' The older Eurex numbers 28820, 28731, 28821 and 28822 are used for aggressor
                    ' and order-count fields; ParseTag maps both these and the newer
                    ' 2445/2446/2449/2450 onto the same entry properties.
                    AddTag (loSB, "28731", loItem.AggressorSide, True)
                    AddTag (loSB, "28821", loItem.NumberOfBuyOrders, True)
                    AddTag (loSB, "28822", loItem.NumberOfSellOrders, True)
                    AddTag (loSB, "28869", loItem.RestingCxlQty, True)
                    AddTag (loSB, "278", loItem.MDEntryID, True)
                Next
            ' Same entry block as the earlier Eurex layout, plus TotalNumberOfTrades (6139),
            ' NonDisclosedTradeVolume (28873) and a Parties block.
            Case FixMessageVersion.EurexEDS50,
                 FixMessageVersion.EurexEDS60,
                 FixMessageVersion.EurexEDS61,
                 FixMessageVersion.EurexEDS70,
                 FixMessageVersion.EurexEDS71,
                 FixMessageVersion.EurexEDS80,
                 FixMessageVersion.EurexEDS81,
                 FixMessageVersion.EurexEDS90,
                 FixMessageVersion.EurexEDS91,
                 FixMessageVersion.EurexEDS100,
                 FixMessageVersion.EurexEDS101,
                 FixMessageVersion.EurexEDS110,
                 FixMessageVersion.EurexEDS111,
                 FixMessageVersion.EurexEDS120,
                 FixMessageVersion.EurexEDS121,
                 FixMessageVersion.EurexEDS130,
                 FixMessageVersion.EurexEDS131,
                 FixMessageVersion.EurexEDS140

                AddTag (loSB, "1300", MarketSegmentID, False)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "48", loItem.SecurityID, False)
                    AddTag (loSB, "22", loItem.SecurityIDSource, False)
                    AddTag (loSB, "1021", loItem.MDBookType, True)
                    AddTag (loSB, "1173", loItem.MDSubBookType, True)
                    AddTag (loSB, "270", loItem.MDEntryPx, True)
                    AddTag (loSB, "271", loItem.MDEntrySize, True)
                    AddTag (loSB, "346", loItem.NumberOfOrders, True)
                    AddTag (loSB, "1023", loItem.MDPriceLevel, True)
                    AddTag (loSB, "273", loItem.MDEntryTime, True)
                    AddTag (loSB, "828", loItem.TradeType, True)
                    AddTag (loSB, "1020", loItem.TradeVolume, True)
                    AddTag (loSB, "277", loItem.TradeCondition, True)
                    AddTag (loSB, "28819", loItem.MDGapIndicator, True)
                    AddTag (loSB, "28820", loItem.AggressorTimestamp, True)
                    AddTag (loSB, "28731", loItem.AggressorSide, True)
                    AddTag (loSB, "28821", loItem.NumberOfBuyOrders, True)
                    AddTag (loSB, "28822", loItem.NumberOfSellOrders, True)
                    AddTag (loSB, "6139", loItem.TotalNumberOfTrades, True)
                    AddTag (loSB, "28869", loItem.RestingCxlQty, True)
                    AddTag (loSB, "278", loItem.MDEntryID, True)
                    AddTag (loSB, "28873", loItem.NonDisclosedTradeVolume, True)
                    ' Parties belongs to the message, yet this block sits inside the entry loop,
                    ' so the whole party list follows every entry: two entries and three parties
                    ' give 453 with "3" twice, each followed by the same three 448/447/452
                    ' triplets. With no parties, not even 453 is written.
                    If Parties.Count > 0 Then
                        AddTag (loSB, "453", Parties.Count.ToString, False)
                        For Each Party In Parties
                            AddTag (loSB, "448", Party.PartyID, False)
                            AddTag (loSB, "447", Party.PartyIDSource, False)
                            AddTag (loSB, "452", Party.PartyRole, False)
                        Next
                    End If
                Next
            ' From here on each entry starts with MDOriginType (1024), and the aggressor and
            ' order-count fields use 2445, 2446, 2449 and 2450.
            Case FixMessageVersion.EurexEMDI40
                AddTag (loSB, "1300", MarketSegmentID, False)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "1024", loItem.MDOriginType, False)
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "48", loItem.SecurityID, False)
                    AddTag (loSB, "22", loItem.SecurityIDSource, False)
                    AddTag (loSB, "1021", loItem.MDBookType, True)
                    AddTag (loSB, "1173", loItem.MDSubBookType, True)
                    AddTag (loSB, "270", loItem.MDEntryPx, True)
                    AddTag (loSB, "271", loItem.MDEntrySize, True)
                    AddTag (loSB, "346", loItem.NumberOfOrders, True)
                    AddTag (loSB, "1023", loItem.MDPriceLevel, True)
                    AddTag (loSB, "273", loItem.MDEntryTime, True)
                    ' PotentialSecurityTradingEvent and QuoteCondition first appear in the Eurex
                    ' layouts here.
                    AddTag (loSB, "28872", loItem.PotentialSecurityTradingEvent, True)
                    AddTag (loSB, "276", loItem.QuoteCondition, True)
                    AddTag (loSB, "828", loItem.TradeType, True)
                    AddTag (loSB, "1020", loItem.TradeVolume, True)
                    AddTag (loSB, "277", loItem.TradeCondition, True)
                    AddTag (loSB, "28819", loItem.MDGapIndicator, True)
                    AddTag (loSB, "2445", loItem.AggressorTimestamp, True)
                    AddTag (loSB, "2446", loItem.AggressorSide, True)
                    ' On parse, 2449 and 2450 are kept only when the entry's MDEntryType is "2"
                    ' and its TradeCondition is not "a", so for other entries these values do not
                    ' come back after a round trip.
                    AddTag (loSB, "2449", loItem.NumberOfBuyOrders, True)
                    AddTag (loSB, "2450", loItem.NumberOfSellOrders, True)
                    AddTag (loSB, "28869", loItem.RestingCxlQty, True)
                    AddTag (loSB, "278", loItem.MDEntryID, True)
                    AddTag (loSB, "28873", loItem.NonDisclosedTradeVolume, True)
                Next
            ' Identical to the EurexEMDI40 layout apart from TotalNumberOfTrades (6139) before
            ' RestingCxlQty.
            Case FixMessageVersion.EurexEMDI50
                AddTag (loSB, "1300", MarketSegmentID, False)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "1024", loItem.MDOriginType, False)
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "48", loItem.SecurityID, False)
                    AddTag (loSB, "22", loItem.SecurityIDSource, False)
                    AddTag (loSB, "1021", loItem.MDBookType, True)
                    AddTag (loSB, "1173", loItem.MDSubBookType, True)
                    AddTag (loSB, "270", loItem.MDEntryPx, True)
                    AddTag (loSB, "271", loItem.MDEntrySize, True)
                    AddTag (loSB, "346", loItem.NumberOfOrders, True)
                    AddTag (loSB, "1023", loItem.MDPriceLevel, True)
                    AddTag (loSB, "273", loItem.MDEntryTime, True)
                    AddTag (loSB, "28872", loItem.PotentialSecurityTradingEvent, True)
                    AddTag (loSB, "276", loItem.QuoteCondition, True)
                    AddTag (loSB, "828", loItem.TradeType, True)
                    AddTag (loSB, "1020", loItem.TradeVolume, True)
                    AddTag (loSB, "277", loItem.TradeCondition, True)
                    AddTag (loSB, "28819", loItem.MDGapIndicator, True)
                    AddTag (loSB, "2445", loItem.AggressorTimestamp, True)
                    AddTag (loSB, "2446", loItem.AggressorSide, True)
                    AddTag (loSB, "2449", loItem.NumberOfBuyOrders, True)
                    AddTag (loSB, "2450", loItem.NumberOfSellOrders, True)
                    AddTag (loSB, "6139", loItem.TotalNumberOfTrades, True)
                    AddTag (loSB, "28869", loItem.RestingCxlQty, True)
                    AddTag (loSB, "278", loItem.MDEntryID, True)
                    AddTag (loSB, "28873", loItem.NonDisclosedTradeVolume, True)
                Next
            ' Extends the EurexEMDI50 layout with AlgorithmicTradeIndicator, MultiLegReportingType
            ' and MultiLegPriceModel around TradeCondition, and brings back the per-entry Parties
            ' block used by the EDS50 group.
            Case FixMessageVersion.EurexEMDI60,
                 FixMessageVersion.EurexEMDI61,
                 FixMessageVersion.EurexEMDI70,
                 FixMessageVersion.EurexEMDI71,
                 FixMessageVersion.EurexEMDI80,
                 FixMessageVersion.EurexEMDI81,
                 FixMessageVersion.EurexEMDI90,
                 FixMessageVersion.EurexEMDI91,
                 FixMessageVersion.EurexEMDI100,
                 FixMessageVersion.EurexEMDI101,
                 FixMessageVersion.EurexEMDI110,
                 FixMessageVersion.EurexEMDI111,
                 FixMessageVersion.EurexEMDI120,
                 FixMessageVersion.EurexEMDI121

                AddTag (loSB, "1300", MarketSegmentID, False)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "1024", loItem.MDOriginType, False)
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "48", loItem.SecurityID, False)
                    AddTag (loSB, "22", loItem.SecurityIDSource, False)
                    AddTag (loSB, "1021", loItem.MDBookType, True)
                    AddTag (loSB, "1173", loItem.MDSubBookType, True)
                    AddTag (loSB, "270", loItem.MDEntryPx, True)
                    AddTag (loSB, "271", loItem.MDEntrySize, True)
                    AddTag (loSB, "346", loItem.NumberOfOrders, True)
                    AddTag (loSB, "1023", loItem.MDPriceLevel, True)
                    AddTag (loSB, "273", loItem.MDEntryTime, True)
                    AddTag (loSB, "28872", loItem.PotentialSecurityTradingEvent, True)
                    AddTag (loSB, "276", loItem.QuoteCondition, True)
                    AddTag (loSB, "828", loItem.TradeType, True)
                    AddTag (loSB, "1020", loItem.TradeVolume, True)
                    AddTag (loSB, "2667", loItem.AlgorithmicTradeIndicator, True)
                    AddTag (loSB, "277", loItem.TradeCondition, True)
                    AddTag (loSB, "442", loItem.MultiLegReportingType, True)
                    AddTag (loSB, "28750", loItem.MultiLegPriceModel, True)
                    AddTag (loSB, "28819", loItem.MDGapIndicator, True)
                    AddTag (loSB, "2445", loItem.AggressorTimestamp, True)
                    AddTag (loSB, "2446", loItem.AggressorSide, True)
                    AddTag (loSB, "2449", loItem.NumberOfBuyOrders, True)
                    AddTag (loSB, "2450", loItem.NumberOfSellOrders, True)
                    AddTag (loSB, "6139", loItem.TotalNumberOfTrades, True)
                    AddTag (loSB, "28869", loItem.RestingCxlQty, True)
                    AddTag (loSB, "278", loItem.MDEntryID, True)
                    AddTag (loSB, "28873", loItem.NonDisclosedTradeVolume, True)
                    If Parties.Count > 0 Then
                        AddTag (loSB, "453", Parties.Count.ToString, False)
                        For Each Party In Parties
                            AddTag (loSB, "448", Party.PartyID, False)
                            AddTag (loSB, "447", Party.PartyIDSource, False)
                            AddTag (loSB, "452", Party.PartyRole, False)
                        Next
                    End If
                Next

            ' Extends the EurexEMDI60 layout with TransBkdTime (483), and writes NumberOfBuyOrders
            ' and NumberOfSellOrders twice per entry, under 28911/28912 and again under 2449/2450.
            Case FixMessageVersion.EurexEMDI130,
                 FixMessageVersion.EurexEMDI131,
                 FixMessageVersion.EurexEMDI140


                AddTag (loSB, "1300", MarketSegmentID, False)
                AddTag (loSB, "268", MDEntries.Count.ToString, False)
                For Each loItem In MDEntries
                    AddTag (loSB, "1024", loItem.MDOriginType, False)
                    AddTag (loSB, "279", loItem.MDUpdateAction, False)
                    AddTag (loSB, "269", loItem.MDEntryType, False)
                    AddTag (loSB, "48", loItem.SecurityID, False)
                    AddTag (loSB, "22", loItem.SecurityIDSource, False)
                    AddTag (loSB, "1021", loItem.MDBookType, True)
                    AddTag (loSB, "1173", loItem.MDSubBookType, True)
                    AddTag (loSB, "270", loItem.MDEntryPx, True)
                    AddTag (loSB, "271", loItem.MDEntrySize, True)
                    AddTag (loSB, "346", loItem.NumberOfOrders, True)
                    AddTag (loSB, "1023", loItem.MDPriceLevel, True)
                    AddTag (loSB, "273", loItem.MDEntryTime, True)
                    AddTag (loSB, "28872", loItem.PotentialSecurityTradingEvent, True)
                    AddTag (loSB, "276", loItem.QuoteCondition, True)
                    AddTag (loSB, "828", loItem.TradeType, True)
                    AddTag (loSB, "1020", loItem.TradeVolume, True)
                    AddTag (loSB, "2667", loItem.AlgorithmicTradeIndicator, True)
                    AddTag (loSB, "277", loItem.TradeCondition, True)
                    AddTag (loSB, "442", loItem.MultiLegReportingType, True)
                    AddTag (loSB, "28750", loItem.MultiLegPriceModel, True)
                    AddTag (loSB, "28819", loItem.MDGapIndicator, True)
                    ' On parse, 28911/28912 land only when MDOriginType is "1". For an entry with
                    ' MDOriginType "1", MDEntryType "2", no TradeCondition and NumberOfBuyOrders
                    ' "5", both 28911 and the later 2449 are accepted and both store "5".
                    AddTag (loSB, "28911", loItem.NumberOfBuyOrders, True)
                    AddTag (loSB, "28912", loItem.NumberOfSellOrders, True)
                    AddTag (loSB, "2445", loItem.AggressorTimestamp, True)
                    AddTag (loSB, "483", loItem.TransBkdTime, True)
                    AddTag (loSB, "2446", loItem.AggressorSide, True)
                    AddTag (loSB, "2449", loItem.NumberOfBuyOrders, True)
                    AddTag (loSB, "2450", loItem.NumberOfSellOrders, True)
                    AddTag (loSB, "6139", loItem.TotalNumberOfTrades, True)
                    AddTag (loSB, "28869", loItem.RestingCxlQty, True)
                    AddTag (loSB, "278", loItem.MDEntryID, True)
                    AddTag (loSB, "28873", loItem.NonDisclosedTradeVolume, True)
                    If Parties.Count > 0 Then
                        AddTag (loSB, "453", Parties.Count.ToString, False)
                        For Each Party In Parties
                            AddTag (loSB, "448", Party.PartyID, False)
                            AddTag (loSB, "447", Party.PartyIDSource, False)
                            AddTag (loSB, "452", Party.PartyRole, False)
                        Next
                    End If
                Next

        End Select

        ' Encoding.ASCII turns any character outside 0 to 127 into "?", so non-ASCII text, for
        ' example in Text (58), does not survive the byte form.
        Return System.Text.Encoding.ASCII.GetBytes (loSB.ToString)
    End Function

    ''' <summary>
    ''' Takes one tag/value pair and returns True when this message owns the tag, False otherwise.
    ''' Group values go to whatever GetActive returns for the tag, so the result depends on tag
    ''' order. A value lands on the entry GroupList treats as active when the tag arrives. The
    ''' conditional cases 2449, 2450, 28911 and 28912 read fields of that entry, which must already
    ''' have been parsed.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean

        ' Base tags are tried first; a tag the base accepts never reaches the cases below, even if
        ' one of them lists it.
        If MyBase.ParseTag(piTag, psValue) Then Return True
        Select Case piTag
            ' MDReqID, TransactTime and MatchEventIndicator are message-level and overwrite any
            ' earlier value with the same tag.
            Case 262
                MDReqID = psValue
            Case 60
                TransactTime = psValue
            Case 5799
                MatchEventIndicator = psValue
            'MDEntries
            Case 55
                MDEntries.GetActive (piTag).Symbol = psValue
            Case 461
                MDEntries.GetActive (piTag).CFICode = psValue
            ' 10010 carries the InstrumentLegs count, but the value is discarded; only GetActive
            ' is called on MDEntries, and the legs themselves are filled by the 10004, 10000, 541
            ' and 10001 cases.
            Case 10010
                MDEntries.GetActive (piTag)
            ' Leg tags go two levels down: the active MDEntry, then that entry's active
            ' InstrumentLeg, each picked by GetActive with the same tag.
            Case 10004
                MDEntries.GetActive (piTag).InstrumentLegs.GetActive (piTag).PromptType = psValue
            Case 10000
                MDEntries.GetActive (piTag).InstrumentLegs.GetActive (piTag).MaturityRollingPrompt = psValue
            Case 541
                MDEntries.GetActive (piTag).InstrumentLegs.GetActive (piTag).MaturityDate = psValue
            Case 10001
                MDEntries.GetActive (piTag).InstrumentLegs.GetActive (piTag).MaturityAveragePrompt = psValue
            Case 202
                MDEntries.GetActive (piTag).StrikePrice = psValue
            ' The only tag whose destination depends on MessageVersion: CME_FIXFAST keeps one
            ' TradeDate for the message, every other version keeps it on the active entry,
            ' matching where BuildMessageBytes reads it.
            Case 75
                Select Case CType (MessageVersion, FixMessageVersion)
                    Case FixMessageVersion.CME_FIXFAST
                        TradeDate = psValue
                    Case Else
                        MDEntries.GetActive (piTag).TradeDate = psValue
                End Select
            Case 1021
                MDEntries.GetActive (piTag).MDBookType = psValue
            Case 1173
                MDEntries.GetActive (piTag).MDSubBookType = psValue
            Case 10040
                MDEntries.GetActive (piTag).TradeTime = psValue
            Case 574
                MDEntries.GetActive (piTag).MatchType = psValue
            Case 10037
                MDEntries.GetActive (piTag).MDEntrySession = psValue
            Case 10035
                MDEntries.GetActive (piTag).MDSource = psValue
            Case 1149
                MDEntries.GetActive (piTag).HighLimitPrice = psValue
            Case 1148
                MDEntries.GetActive (piTag).LowLimitPrice = psValue
            Case 1143
                MDEntries.GetActive (piTag).MaxPriceVariation = psValue
            Case 1180
                MDEntries.GetActive (piTag).ApplID = psValue

            ' OrderID is stored on both the active OrderIDEntries item and the active MDEntries
            ' item, so both lists get a GetActive call for each 37.
            Case 37
                OrderIDEntries.GetActive (piTag).OrderID = psValue
                MDEntries.GetActive (piTag).OrderID = psValue
            ' LastQty is kept only in OrderIDEntries; no layout in BuildMessageBytes writes that
            ' list, so it reaches output only through BuildMessageXML.
            Case 32
                OrderIDEntries.GetActive (piTag).LastQty = psValue

            'MDEntries
            Case 279
                MDEntries.GetActive (piTag).MDUpdateAction = psValue
            Case 1024
                MDEntries.GetActive (piTag).MDOriginType = psValue
            Case 285
                MDEntries.GetActive (piTag).DeleteReason = psValue
            Case 269
                MDEntries.GetActive (piTag).MDEntryType = psValue
            Case 10054
                MDEntries.GetActive (piTag).MDEntryTASPxType = psValue
            Case 270
                MDEntries.GetActive (piTag).MDEntryPx = psValue
            Case 5474
                MDEntries.GetActive (piTag).AbbreviatedPrice = psValue
            Case 10013
                MDEntries.GetActive (piTag).MDEntryPxType = psValue
            Case 15
                MDEntries.GetActive (piTag).Currency = psValue
            Case 10029
                MDEntries.GetActive (piTag).MDEntryPriceDifferential = psValue
            Case 10036
                MDEntries.GetActive (piTag).MDEntryPremium = psValue
            Case 10044
                MDEntries.GetActive (piTag).WithDrawn = psValue
            Case 271
                MDEntries.GetActive (piTag).MDEntrySize = psValue
            Case 272
                MDEntries.GetActive (piTag).MDEntryDate = psValue
            Case 273
                MDEntries.GetActive (piTag).MDEntryTime = psValue
            Case 28872
                MDEntries.GetActive (piTag).PotentialSecurityTradingEvent = psValue
            Case 25155
                MDEntries.GetActive (piTag).SoldOutIndicator = psValue
            Case 290
                MDEntries.GetActive (piTag).MDEntryPositionNo = psValue
            Case 59
                MDEntries.GetActive (piTag).TimeInForce = psValue
            Case 40
                MDEntries.GetActive (piTag).OrdType = psValue
            ' 418 and 828 both fill TradeType; ICE writes it back as 418, the Eurex layouts as
            ' 828.
            Case 418
                MDEntries.GetActive (piTag).TradeType = psValue
            Case 9175
                MDEntries.GetActive (piTag).OrderState = psValue
            Case 9141
                MDEntries.GetActive (piTag).SequenceId = psValue
            Case 9003
                MDEntries.GetActive (piTag).ImpliedIndicator = psValue
            Case 387
                MDEntries.GetActive (piTag).TotalVolumeTraded = psValue
            Case 58
                MDEntries.GetActive (piTag).Text = psValue
            Case 286
                MDEntries.GetActive (piTag).OpenCloseSettleFlag = psValue
            Case 83
                MDEntries.GetActive (piTag).RptSeq = psValue
            Case 276
                MDEntries.GetActive (piTag).QuoteCondition = psValue
            Case 2667
                MDEntries.GetActive (piTag).AlgorithmicTradeIndicator = psValue
            Case 277
                MDEntries.GetActive (piTag).TradeCondition = psValue
            Case 442
                MDEntries.GetActive (piTag).MultiLegReportingType = psValue
            Case 28750
                MDEntries.GetActive (piTag).MultiLegPriceModel = psValue
            Case 7555
                MDEntries.GetActive (piTag).TradeSeqNoSeries = psValue
            Case 1023
                MDEntries.GetActive (piTag).MDPriceLevel = psValue
            Case 346
                MDEntries.GetActive (piTag).NumberOfOrders = psValue
            Case 48
                MDEntries.GetActive (piTag).SecurityID = psValue
            Case 22
                MDEntries.GetActive (piTag).SecurityIDSource = psValue
            Case 336
                MDEntries.GetActive (piTag).TradingSessionID = psValue
            Case 274
                MDEntries.GetActive (piTag).TickDirection = psValue
            Case 451
                MDEntries.GetActive (piTag).NetChgPrevDay = psValue
            Case 1020
                MDEntries.GetActive (piTag).TradeVolume = psValue
            Case 1070
                MDEntries.GetActive (piTag).MDQuoteType = psValue
            ' 5797, 2446 and 28731 all set AggressorSide; CME_FIXFAST writes it as 5797, the
            ' EurexEDS/EMDI/EMDI25 layout as 28731, and the EurexEMDI40-onward layouts as 2446.
            Case 5797
                MDEntries.GetActive (piTag).AggressorSide = psValue
            Case 64
                MDEntries.GetActive (piTag).SettlDate = psValue
            Case 5790
                MDEntries.GetActive (piTag).FixingBracket = psValue
            Case 278
                MDEntries.GetActive (piTag).MDEntryID = psValue
            ' The LME report fields are message-level, so values that arrive between or after
            ' entries are not attached to any entry.
            Case 10030
                MDReportCode = psValue
            Case 10031
                MDReportName = psValue
            Case 10032
                MDReportVersion = psValue
            Case 10033
                MDReportFragmentNo = psValue
            Case 10034
                MDReportLastFragment = psValue
            Case 10038
                MDEntryTradeType = psValue

            ' MDMkt is written back only by the T4 layout.
            Case 275
                MDEntries.GetActive (piTag).MDMkt = psValue

            ' MarketSegmentID is the first body tag in every Eurex layout.
            Case 1300
                MarketSegmentID = psValue

            Case 828
                MDEntries.GetActive (piTag).TradeType = psValue

            Case 28819
                MDEntries.GetActive (piTag).MDGapIndicator = psValue

            ' Both timestamp numbers share one property, so whichever number arrives,
            ' BuildMessageBytes writes it under the number its own layout uses.
            Case 28820, 2445
                MDEntries.GetActive (piTag).AggressorTimestamp = psValue

            Case 2446, 28731
                MDEntries.GetActive (piTag).AggressorSide = psValue

            Case 28821
                MDEntries.GetActive (piTag).NumberOfBuyOrders = psValue
            Case 28822
                MDEntries.GetActive (piTag).NumberOfSellOrders = psValue
            Case 28869
                MDEntries.GetActive (piTag).RestingCxlQty = psValue
            Case 1003
                MDEntries.GetActive (piTag).TradeID = psValue
            Case 326
                MDEntries.GetActive (piTag).SecurityTradingStatus = psValue
            Case 28873
                MDEntries.GetActive (piTag).NonDisclosedTradeVolume = psValue
            Case 483
                MDEntries.GetActive (piTag).TransBkdTime = psValue
            Case 10043
                MaturityExchangeRateDate = psValue
            ' Party triplets go to the active FIXParty in the single message-level Parties list,
            ' whichever entry they followed on the wire.
            Case 447
                Parties.GetActive (piTag).PartyIDSource = psValue
            Case 448
                Parties.GetActive (piTag).PartyID = psValue
            Case 452
                Parties.GetActive (piTag).PartyRole = psValue
            Case 2449
                ' Accepted only for an entry already marked MDEntryType "2" whose TradeCondition
                ' is not "a". With 269=2 and no 277 the value is stored; with 277=a, or with 269
                ' arriving after 2449, it is dropped, yet the tag still counts as handled.
                If MDEntries.GetActive (piTag).MDEntryType = "2" AndAlso MDEntries.GetActive (piTag).TradeCondition <> "a" Then
                    MDEntries.GetActive (piTag).NumberOfBuyOrders = psValue
                End If
            Case 2450
                If MDEntries.GetActive (piTag).MDEntryType = "2" AndAlso MDEntries.GetActive (piTag).TradeCondition <> "a" Then
                    MDEntries.GetActive (piTag).NumberOfSellOrders = psValue
                End If
            Case 28911
                ' Accepted only when the entry's MDOriginType, from tag 1024, is already "1"; the
                ' EurexEMDI40-onward layouts write 1024 first in each entry so it precedes this
                ' tag.
                If MDEntries.GetActive (piTag).MDOriginType = "1" Then
                    MDEntries.GetActive (piTag).NumberOfBuyOrders = psValue
                End If
            Case 28912
                If MDEntries.GetActive (piTag).MDOriginType = "1" Then
                    MDEntries.GetActive (piTag).NumberOfSellOrders = psValue
                End If
            ' TotalNumberOfTrades is stored without conditions, unlike the order-count tags above.
            Case 6139
                MDEntries.GetActive (piTag).TotalNumberOfTrades = psValue
            ' The group counts carry no data of their own because BuildMessageBytes recomputes 268
            ' and 453 from the list sizes; 37705 is likewise accepted and discarded.
            Case 268,
            453,
            37705
                'nop
            Case Else
                ' False tells the caller that neither the base class nor this class knows the tag.
                Return False
        End Select

        ' Each matched case counts as handled, including the conditional ones that stored nothing
        ' and the no-op counts.
        Return True
    End Function

    ''' <summary>
    ''' Builds one element named after MessageType, writes the base attributes and then this
    ''' message's fields, and appends the group items through their own AddMessageXML in the order
    ''' MDEntries, OrderIDEntries, Parties. Only the element's OuterXml is returned; the XmlDocument
    ''' serves as the factory for the node.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New XmlDocument ()
        ' The empty namespace URI leaves the element without a namespace.
        Dim loBN As XmlNode = loDoc.CreateNode (XmlNodeType.Element, MessageType.ToString (), "")
        loDoc.AppendChild (loBN)

        SaveBaseAttributes (loBN)
        XMLUtil.SaveAttribute (loBN, "MDReqID", MDReqID, False)
        XMLUtil.SaveAttribute (loBN, "TradeDate", TradeDate, False)
        XMLUtil.SaveAttribute (loBN, "MDReportCode", MDReportCode, False)
        XMLUtil.SaveAttribute (loBN, "MDReportName", MDReportName, False)
        XMLUtil.SaveAttribute (loBN, "MDReportVersion", MDReportVersion, False)
        XMLUtil.SaveAttribute (loBN, "MDReportFragmentNo", MDReportFragmentNo, False)
        XMLUtil.SaveAttribute (loBN, "MDReportLastFragment", MDReportLastFragment, False)
        XMLUtil.SaveAttribute (loBN, "MDEntryTradeType", MDEntryTradeType, False)
        XMLUtil.SaveAttribute (loBN, "MarketSegmentID", MarketSegmentID, False)

        ' TransactTime and MatchEventIndicator use the SaveAttribute overload without the final
        ' Boolean, unlike the other message fields.
        XMLUtil.SaveAttribute (loBN, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute (loBN, "MatchEventIndicator", MatchEventIndicator)
        XMLUtil.SaveAttribute (loBN, "MaturityExchangeRateDate", MaturityExchangeRateDate, False)
        ' Entries are written in list order, so the XML keeps the wire order of the group.
        For Each loItem In MDEntries
            loItem.AddMessageXML (loBN)
        Next
        For Each loItem In OrderIDEntries
            loItem.AddMessageXML (loBN)
        Next
        For Each loItem In Parties
            loItem.AddMessageXML (loBN)
        Next
        Return loBN.OuterXml
    End Function

    ''' <summary>
    ''' Tag 262; written by the ICE, LME, NADEX and T4 layouts.
    ''' </summary>
    Public MDReqID As String
    ''' <summary>
    ''' Message-level trade date, used only for CME_FIXFAST; other versions keep tag 75 on each
    ''' entry.
    ''' </summary>
    Public TradeDate As String
    ''' <summary>
    ''' Tags 10030 to 10034, written only by the LME layout after all entries.
    ''' </summary>
    Public MDReportCode As String
    Public MDReportName As String
    Public MDReportVersion As String
    Public MDReportFragmentNo As String
    Public MDReportLastFragment As String
    ''' <summary>
    ''' Tag 10038, written only by the LME layout.
    ''' </summary>
    Public MDEntryTradeType As String
    ''' <summary>
    ''' Tag 1300, written ahead of the entry group by every Eurex layout.
    ''' </summary>
    Public MarketSegmentID As String
    ''' <summary>
    ''' Tag 60; parsed and saved to XML, but no layout in BuildMessageBytes writes it.
    ''' </summary>
    Public TransactTime As String
    ''' <summary>
    ''' Message-level value from tag 5799, saved as an XML attribute.
    ''' </summary>
    Public MatchEventIndicator As String

    ''' <summary>
    ''' Tag 10043, the last tag of the LME layout.
    ''' </summary>
    Public MaturityExchangeRateDate As String

    ''' <summary>
    ''' The main repeating group: its Count becomes tag 268 in every layout, and most tags parsed
    ''' here land on its active entry.
    ''' </summary>
    Public MDEntries As GroupList (Of FIXMDEntry)
    ''' <summary>
    ''' Filled from tags 37 and 32 during parsing and written out only in the XML form.
    ''' </summary>
    Public OrderIDEntries As GroupList (Of FIXMDOrderIDEntry)
    ''' <summary>
    ''' Message-wide party list, emitted as 453 groups only by the EurexEDS50-onward and
    ''' EurexEMDI60-onward layouts and only when it is not empty.
    ''' </summary>
    Public Parties As GroupList (Of FIXParty)
End Class
