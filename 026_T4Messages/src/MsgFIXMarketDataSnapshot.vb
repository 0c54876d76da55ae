' Models a market data snapshot made of FIX tags and converts it between three forms: the public
' fields and group lists below, a tag string sent as ASCII bytes, and an XML element.
' InitMessageData resets the fields it lists to empty strings and gives the two repeating groups,
' MDEntries and InstrumentLegs, fresh lists. ParseTag receives one tag and value at a time, stores
' message-level tags in fields and routes group tags to the member that GetActive returns.
' BuildMessageBytes writes the fields back out in one of several tag layouts chosen by
' MessageVersion, while BuildMessageXML writes every field whatever the version. MessageVersion is
' therefore shared state: it decides the output layout and also where tag 75 is stored when
' parsing.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Xml

''' <summary>
''' Snapshot message built on MsgFIXBase. Both constructors fix the type to FIXMarketDataSnapshot
''' and the category to Depth. Each of the four overrides below lets the base class handle its
''' common part first, then deals with this class's own fields: InitMessageData calls
''' BaseInitMessageData, BuildMessageBytes appends BaseBuildMessage, ParseTag asks MyBase.ParseTag,
''' and BuildMessageXML calls SaveBaseAttributes.
''' </summary>
Public Class MsgFIXMarketDataSnapshot
    Inherits MsgFIXBase

    ''' <summary>
    ''' Creates a snapshot with no payload. The caller fills the public fields and sets the version
    ''' before building bytes, because the version picks the layout in BuildMessageBytes.
    ''' </summary>
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXMarketDataSnapshot, T4.Messages.MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Creates a snapshot from a received payload by handing piMessageVersion and pbData to the
    ''' base constructor together. The version given here later decides where ParseTag stores tag 75
    ''' and which layout BuildMessageBytes writes.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXMarketDataSnapshot, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Puts the message into its empty state, base fields first and then this class's fields. The
    ''' group lists are replaced with new instances rather than cleared, so any reference taken
    ''' earlier to MDEntries or InstrumentLegs still points at the old members.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        ' A new list starts with Count 0. ParseTag's handling of tag 1021 depends on that: while
        ' no entry exists yet, it treats 1021 as the message-level book type.
        MDEntries = New MsgFIXRoot.GroupList(Of FIXMDEntry)
        MDReqID = ""
        Symbol = ""
        CFICode = ""
        ' Legs are used only by the LME layout, but the list is created for every version so the
        ' loops in BuildMessageBytes and BuildMessageXML always have a list to walk.
        InstrumentLegs = New MsgFIXRoot.GroupList(Of FIXInstrumentLeg)
        ' The strings are set to empty strings rather than left as Nothing. The AddTag and
        ' XMLUtil.SaveAttribute calls therefore receive a String for each of these fields even
        ' when no tag set it.
        TotalVolumeTraded = ""
        RptSeq = ""
        TotNumReports = ""
        MDBookType = ""
        SecurityID = ""
        SecurityIDSource = ""
        MDSecurityTradingStatus = ""
        MDReportCode = ""
        MDReportName = ""
        MDReportVersion = ""
        MDReportFragmentNo = ""
        MDReportLastFragment = ""
        MDEntryTradeType = ""
        RefreshIndicator = ""
        MarketSegmentID = ""
        ProductComplex = ""
        SecurityStatus = ""
        LastUpdateTime = ""
        TradeDateStart = ""
        TradeDateEnd = ""
        SessionStartTime = ""
        SessionEndTime = ""
        ChartType = ""
        DataFormat = ""
        HighLimitPrice = ""
        LowLimitPrice = ""
        MaxPriceVariation = ""
        TradeDate = ""
        TransactTime = ""
        PublishTime = ""
        MaturityExchangeRateDate = ""
        TESSecurityStatus = ""
        AbbreviatedPrice = ""
    End Sub

    ''' <summary>
    ''' Serialises the message through AddTag calls and returns the text as ASCII bytes. The base
    ''' part goes first, then the fields of the layout that matches MessageVersion. Each layout
    ''' fixes both which fields are sent and their order. Order inside a repeating group matters
    ''' because a reader such as ParseTag sees the tags one at a time.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Every layout appends into this one builder. Nothing becomes bytes until the whole string
        ' is converted at the end.
        Dim lsData As New StringBuilder
        ' The base part is appended before any snapshot tag, so the version-specific tags always
        ' follow it.
        lsData.Append(BaseBuildMessage())

        ' MessageVersion is cast to the FIX layout enumeration. A value that matches no Case
        ' leaves the Select with nothing added, so the result then holds only the base part.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            ' ICE layout: request ID, symbol and total volume at message level, then the entry
            ' group. Each entry carries order-level fields such as order ID, order type, order
            ' state and sequence ID.
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(lsData, "262", MDReqID)
                AddTag(lsData, "55", Symbol)
                AddTag(lsData, "387", TotalVolumeTraded)
                ' The group count is written before the members, as FIX repeating groups require.
                ' With two entries this emits 268 with value 2 followed by two runs, each starting
                ' at 269. With an empty list it emits a count of 0 and no members.
                AddTag(lsData, "268", MDEntries.Count)
                ' Each member starts with 269, the first tag of the group, which marks where one
                ' entry ends and the next begins. Keep 269 first if tags are added.
                For Each entry In MDEntries
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "270", entry.MDEntryPx)
                    AddTag(lsData, "271", entry.MDEntrySize)
                    AddTag(lsData, "272", entry.MDEntryDate)
                    AddTag(lsData, "273", entry.MDEntryTime)
                    AddTag(lsData, "59", entry.TimeInForce)
                    AddTag(lsData, "37", entry.OrderID)
                    AddTag(lsData, "40", entry.OrdType)
                    AddTag(lsData, "418", entry.TradeType)
                    AddTag(lsData, "9175", entry.OrderState)
                    AddTag(lsData, "9141", entry.SequenceId)
                    ' 9003 and 58 are the only tags in this layout passed with the third AddTag
                    ' argument set to True.
                    AddTag(lsData, "9003", entry.ImpliedIndicator, True)
                    AddTag(lsData, "58", entry.Text, True)
                Next entry
            ' CME_FIXFAST layout: sequence number, report count, book type, security
            ' identification and trading status precede the group. The entries carry price level,
            ' order count, session, trade volume, tick direction and net change. 1021 is written
            ' here before any entry tag, so ParseTag stores it in the message-level MDBookType.
            Case FIXUtil.FixMessageVersion.CME_FIXFAST
                AddTag(lsData, "83", RptSeq)
                AddTag(lsData, "911", TotNumReports)
                AddTag(lsData, "1021", MDBookType)
                AddTag(lsData, "48", SecurityID)
                AddTag(lsData, "22", SecurityIDSource)
                AddTag(lsData, "1682", MDSecurityTradingStatus)
                AddTag(lsData, "268", MDEntries.Count)
                For Each entry In MDEntries
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "270", entry.MDEntryPx)
                    AddTag(lsData, "271", entry.MDEntrySize)
                    AddTag(lsData, "276", entry.QuoteCondition)
                    AddTag(lsData, "277", entry.TradeCondition)
                    AddTag(lsData, "1023", entry.MDPriceLevel)
                    AddTag(lsData, "346", entry.NumberOfOrders)
                    AddTag(lsData, "336", entry.TradingSessionID)
                    AddTag(lsData, "1020", entry.TradeVolume)
                    AddTag(lsData, "274", entry.TickDirection)
                    AddTag(lsData, "451", entry.NetChgPrevDay)
                Next entry

            ' LME layout. It is the only one that writes InstrumentLegs and the report trailer
            ' tags 10030 to 10034. The legs are written as their own counted group ahead of the
            ' entry group, so the two groups never interleave.
            Case FIXUtil.FixMessageVersion.LME
                AddTag(lsData, "262", MDReqID)
                ' PublishTime and AbbreviatedPrice sit between the request ID and the symbol. They
                ' are passed with True, unlike the message-level tags around them.
                AddTag(lsData, "10028", PublishTime, True)
                AddTag(lsData, "5474", AbbreviatedPrice, True)
                AddTag(lsData, "55", Symbol)
                AddTag(lsData, "461", CFICode)
                ' 10010 carries the leg count. ParseTag accepts 10010 without storing it; leg
                ' fields reach a leg through InstrumentLegs.GetActive instead.
                AddTag(lsData, "10010", InstrumentLegs.Count)
                ' 10004 is written first in each leg and without True, while the three maturity
                ' fields after it carry True. Keep 10004 first so each leg opens with the same
                ' tag.
                For Each leg In InstrumentLegs
                    AddTag(lsData, "10004", leg.PromptType)
                    AddTag(lsData, "10000", leg.MaturityRollingPrompt, True)
                    AddTag(lsData, "541", leg.MaturityDate, True)
                    AddTag(lsData, "10001", leg.MaturityAveragePrompt, True)
                Next leg
                ' StrikePrice sits between the leg group and the entry group. ParseTag treats 202
                ' as message-level, so it lands in the field wherever it appears.
                AddTag(lsData, "202", StrikePrice)
                AddTag(lsData, "268", MDEntries.Count)
                ' LME entries carry the most fields of the simpler layouts, among them price type,
                ' currency, premium, market maker, withdrawn and deleted flags, trade sequence,
                ' session and source.
                For Each entry In MDEntries
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "10054", entry.MDEntryTASPxType, True)
                    AddTag(lsData, "270", entry.MDEntryPx)
                    AddTag(lsData, "10013", entry.MDEntryPxType)
                    AddTag(lsData, "15", entry.Currency)
                    AddTag(lsData, "10029", entry.MDEntryPriceDifferential)
                    AddTag(lsData, "10036", entry.MDEntryPremium)
                    AddTag(lsData, "10039", entry.MDEntryMarketMakerID)
                    AddTag(lsData, "10044", entry.WithDrawn, True)
                    AddTag(lsData, "10046", entry.Deleted, True)
                    AddTag(lsData, "271", entry.MDEntrySize)
                    AddTag(lsData, "272", entry.MDEntryDate)
                    AddTag(lsData, "273", entry.MDEntryTime)
                    AddTag(lsData, "277", entry.TradeCondition)
                    AddTag(lsData, "7555", entry.TradeSeqNoSeries)
                    AddTag(lsData, "7554", entry.TradeSeqNo)
                    ' Here 75 is written per entry. ParseTag stores 75 in the active entry only
                    ' when the version is LME or T4; with any other version the same input would
                    ' go to the message-level TradeDate.
                    AddTag(lsData, "75", entry.TradeDate)
                    AddTag(lsData, "10040", entry.TradeTime)
                    AddTag(lsData, "10037", entry.MDEntrySession)
                    AddTag(lsData, "10035", entry.MDSource)
                    AddTag(lsData, "290", entry.MDEntryPositionNo)
                Next entry
                ' The report fields follow the entry group. ParseTag maps 10030 to 10034 and 10038
                ' to message-level fields, so their position after the group does not attach them
                ' to the last entry.
                AddTag(lsData, "10030", MDReportCode)
                AddTag(lsData, "10031", MDReportName)
                AddTag(lsData, "10032", MDReportVersion)
                AddTag(lsData, "10033", MDReportFragmentNo)
                AddTag(lsData, "10034", MDReportLastFragment)
                ' XMLDataLen is written immediately before XMLData, the length-then-data pairing
                ' FIX uses for data fields.
                AddTag(lsData, "212", XMLDataLen)
                AddTag(lsData, "213", XMLData)
                AddTag(lsData, "10038", MDEntryTradeType)
                AddTag(lsData, "10043", MaturityExchangeRateDate, True)
            ' NADEX layout: request ID and symbol, then entries with entry ID and high and low
            ' prices. Nothing is written after the group.
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(lsData, "262", MDReqID)
                AddTag(lsData, "55", Symbol)
                AddTag(lsData, "268", MDEntries.Count)
                For Each entry In MDEntries
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "278", entry.MDEntryID)
                    AddTag(lsData, "270", entry.MDEntryPx)
                    AddTag(lsData, "271", entry.MDEntrySize)
                    AddTag(lsData, "332", entry.HighPx)
                    AddTag(lsData, "333", entry.LowPx)
                Next entry
            ' CBOE layout. A full instrument description (security ID and source, type, maturity,
            ' put or call, strike, exchange) and total volume come before the group. Legal market,
            ' open interest and queue fields come after it.
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(lsData, "262", MDReqID)
                AddTag(lsData, "55", Symbol)
                AddTag(lsData, "48", SecurityID)
                AddTag(lsData, "22", SecurityIDSource)
                AddTag(lsData, "167", SecurityType)
                AddTag(lsData, "200", MaturityMonthYear)
                AddTag(lsData, "205", MaturityDay)
                AddTag(lsData, "201", PutOrCall)
                AddTag(lsData, "202", StrikePrice)
                AddTag(lsData, "207", SecurityExchange)
                AddTag(lsData, "387", TotalVolumeTraded)
                AddTag(lsData, "268", MDEntries.Count)
                For Each entry In MDEntries
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "270", entry.MDEntryPx)
                    AddTag(lsData, "271", entry.MDEntrySize)
                    AddTag(lsData, "272", entry.MDEntryDate)
                    AddTag(lsData, "273", entry.MDEntryTime)
                    AddTag(lsData, "274", entry.TickDirection)
                    AddTag(lsData, "275", entry.MDMkt)
                    AddTag(lsData, "336", entry.TradingSessionID)
                    AddTag(lsData, "276", entry.QuoteCondition)
                    AddTag(lsData, "277", entry.TradeCondition)
                    AddTag(lsData, "283", entry.LocationID)
                    AddTag(lsData, "284", entry.DeskID)
                    AddTag(lsData, "286", entry.OpenCloseSettleFlag)

                    ' Within each CBOE entry, time in force, execution instructions and seller
                    ' days sit between the settle flag and the order count.
                    AddTag(lsData, "59", entry.TimeInForce)
                    AddTag(lsData, "18", entry.ExecInst)
                    AddTag(lsData, "287", entry.SellerDays)

                    AddTag(lsData, "346", entry.NumberOfOrders)
                    AddTag(lsData, "290", entry.MDEntryPositionNo)
                    AddTag(lsData, "58", entry.Text, True)

                    ' 9004 and 9005 close each CBOE entry and, like 58, are passed with True.
                    AddTag(lsData, "9004", entry.CustomerSize, True)
                    AddTag(lsData, "9005", entry.ProfessionalSize, True)

                Next entry
                ' 9316 to 6701 are message-level tags written after the entries. 746 and 9314 both
                ' carry OpenInterest, so they always hold the same value here. ParseTag maps both
                ' back to that field, and when both arrive the later one is kept.
                AddTag(lsData, "9316", LegalMarket)
                AddTag(lsData, "746", OpenInterest)
                AddTag(lsData, "9314", OpenInterest)
                AddTag(lsData, "6699", ApplicationQueueDepth)
                AddTag(lsData, "6701", ApplicationQueueActionTaken)
            ' T4 layout. Almost every tag is passed with True; the exceptions are the counts 268
            ' and 3210 and the leading member tags 269 and 3212. Besides market data it carries
            ' chart request details (3200 to 3205) and chart rows inside each entry.
            Case FIXUtil.FixMessageVersion.T4
                AddTag(lsData, "262", MDReqID, True)
                AddTag(lsData, "55", Symbol, True)
                AddTag(lsData, "48", SecurityID, True)
                AddTag(lsData, "167", SecurityType, True)
                AddTag(lsData, "207", SecurityExchange, True)
                AddTag(lsData, "387", TotalVolumeTraded, True)
                AddTag(lsData, "965", SecurityStatus, True)
                AddTag(lsData, "3200", TradeDateStart, True)
                AddTag(lsData, "3201", TradeDateEnd, True)
                AddTag(lsData, "3202", SessionStartTime, True)
                AddTag(lsData, "3203", SessionEndTime, True)
                AddTag(lsData, "3204", ChartType, True)
                AddTag(lsData, "3205", DataFormat, True)
                AddTag(lsData, "268", MDEntries.Count)
                For Each entry In MDEntries
                    ' 269 opens each T4 entry and is the only entry field written without True.
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "278", entry.MDEntryID, True)
                    AddTag(lsData, "270", entry.MDEntryPx, True)
                    AddTag(lsData, "271", entry.MDEntrySize, True)
                    AddTag(lsData, "273", entry.MDEntryTime, True)
                    AddTag(lsData, "274", entry.TickDirection, True)
                    AddTag(lsData, "277", entry.TradeCondition, True)
                    AddTag(lsData, "18", entry.ExecInst, True)
                    AddTag(lsData, "1023", entry.MDPriceLevel, True)
                    AddTag(lsData, "1020", entry.TradeVolume, True)
                    ' 75 is written per entry here, and ParseTag routes 75 into the active entry
                    ' when the version is T4.
                    AddTag(lsData, "75", entry.TradeDate, True)
                    ' 3301 is the entry's own OrderVolumes; chart rows carry their own
                    ' OrderVolumes under 3253.
                    AddTag(lsData, "3301", entry.OrderVolumes, True)
                    ' The chart group is written only when the entry has chart rows. An entry with
                    ' no rows emits neither 3210 nor any row tag. One with three rows emits 3210
                    ' with value 3, followed by three runs starting at 3212.
                    If entry.ChartData.Count > 0 Then
                        AddTag(lsData, "3210", entry.ChartData.Count)
                        ' Each row opens with 3212, written without True so every row begins with
                        ' the same tag. The tags after it fall into blocks: price format, market
                        ' mode, settlement, open interest, cleared volume, VWAP, quote, TPO,
                        ' trade, bar, tick change and RFQ.
                        For Each orderentry In entry.ChartData
                            AddTag(lsData, "3212", orderentry.Change)
                            AddTag(lsData, "3206", orderentry.Numerator, True)
                            AddTag(lsData, "3207", orderentry.Denominator, True)
                            AddTag(lsData, "3280", orderentry.MinPriceIncrement, True)
                            AddTag(lsData, "3281", orderentry.Decimals, True)
                            AddTag(lsData, "3208", orderentry.PriceCode, True)
                            AddTag(lsData, "3209", orderentry.TickValue, True)
                            AddTag(lsData, "3211", orderentry.TradeDate, True)
                            AddTag(lsData, "3213", orderentry.MarketModeTime, True)
                            AddTag(lsData, "3214", orderentry.MarketMode, True)
                            AddTag(lsData, "3216", orderentry.SettlementTime, True)
                            AddTag(lsData, "3217", orderentry.SettlementPrice, True)
                            AddTag(lsData, "3219", orderentry.HeldSettlementTime, True)
                            AddTag(lsData, "3220", orderentry.HeldSettlementPrice, True)
                            AddTag(lsData, "3222", orderentry.OpenInterestTime, True)
                            AddTag(lsData, "3223", orderentry.OpenInterest, True)
                            AddTag(lsData, "3225", orderentry.ClearedVolumeTime, True)
                            AddTag(lsData, "3226", orderentry.ClearedVolume, True)
                            AddTag(lsData, "3228", orderentry.VWAPTime, True)
                            AddTag(lsData, "3229", orderentry.VWAPrice, True)
                            AddTag(lsData, "3231", orderentry.QuoteTime, True)
                            AddTag(lsData, "3232", orderentry.BidPrice, True)
                            AddTag(lsData, "3233", orderentry.BidRealVolume, True)
                            AddTag(lsData, "3234", orderentry.BidImpliedVolume, True)
                            AddTag(lsData, "3235", orderentry.OfferPrice, True)
                            AddTag(lsData, "3236", orderentry.OfferRealVolume, True)
                            AddTag(lsData, "3237", orderentry.OfferImpliedVolume, True)
                            AddTag(lsData, "3239", orderentry.TPOStartTime, True)
                            AddTag(lsData, "3240", orderentry.TPOPrice, True)
                            AddTag(lsData, "3241", orderentry.TPOVolume, True)
                            AddTag(lsData, "3242", orderentry.TPOVolumeAtBid, True)
                            AddTag(lsData, "3243", orderentry.TPOVolumeAtOffer, True)
                            AddTag(lsData, "3244", orderentry.TPOIsOpening, True)
                            AddTag(lsData, "3245", orderentry.TPOIsClosing, True)
                            AddTag(lsData, "3247", orderentry.TradeTime, True)
                            AddTag(lsData, "3248", orderentry.TradeVolume, True)
                            AddTag(lsData, "3249", orderentry.TradePrice, True)
                            AddTag(lsData, "3250", orderentry.TotalTradedVolume, True)
                            AddTag(lsData, "3251", orderentry.DueToSpread, True)
                            AddTag(lsData, "3252", orderentry.AtBidOrOffer, True)
                            AddTag(lsData, "3253", orderentry.OrderVolumes, True)
                            AddTag(lsData, "3254", orderentry.BarStartTime, True)
                            AddTag(lsData, "3255", orderentry.BarCloseTime, True)
                            AddTag(lsData, "3256", orderentry.BarOpenPrice, True)
                            AddTag(lsData, "3257", orderentry.BarHighPrice, True)
                            AddTag(lsData, "3258", orderentry.BarLowPrice, True)
                            AddTag(lsData, "3259", orderentry.BarClosePrice, True)
                            AddTag(lsData, "3260", orderentry.BarVolume, True)
                            AddTag(lsData, "3261", orderentry.BarBidVolume, True)
                            AddTag(lsData, "3262", orderentry.BarOfferVolume, True)
                            AddTag(lsData, "3263", orderentry.BarTradeCount, True)
                            AddTag(lsData, "3264", orderentry.BarTradesAtBid, True)
                            AddTag(lsData, "3265", orderentry.BarTradesAtOffer, True)
                            AddTag(lsData, "3267", orderentry.TickChangeStartTime, True)
                            AddTag(lsData, "3268", orderentry.TickChangeCloseTime, True)
                            AddTag(lsData, "3269", orderentry.TickChangeVolume, True)
                            AddTag(lsData, "3270", orderentry.TickChangeBidVolume, True)
                            AddTag(lsData, "3271", orderentry.TickChangeOfferVolume, True)
                            AddTag(lsData, "3272", orderentry.TickChangeTradeCount, True)
                            AddTag(lsData, "3273", orderentry.TickChangeTradesAtBid, True)
                            AddTag(lsData, "3274", orderentry.TickChangeTradesAtOffer, True)
                            AddTag(lsData, "3276", orderentry.RFQTime, True)
                            AddTag(lsData, "3277", orderentry.BuySell, True)
                            AddTag(lsData, "3278", orderentry.Volume, True)
                        Next
                    End If
                    ' The encoded text fields follow the chart group. The length 354 comes before
                    ' the text 355, as FIX pairs them, and then 3279 from EncodedTextCRC.
                    AddTag(lsData, "354", entry.EncodedTextLength, True)
                    AddTag(lsData, "355", entry.EncodedText, True)
                    AddTag(lsData, "3279", entry.EncodedTextCRC, True)

                Next entry


            ' All these EurexEDS versions, plus EurexEMDI and EurexEMDI25, share one layout.
            ' Adding a version to this list gives it exactly this tag set.
            Case FIXUtil.FixMessageVersion.EurexEDS, FIXUtil.FixMessageVersion.EurexEMDI, FIXUtil.FixMessageVersion.EurexEMDI25,
                FIXUtil.FixMessageVersion.EurexEDS50, FIXUtil.FixMessageVersion.EurexEDS60, FIXUtil.FixMessageVersion.EurexEDS61,
                FIXUtil.FixMessageVersion.EurexEDS70, FIXUtil.FixMessageVersion.EurexEDS71, FIXUtil.FixMessageVersion.EurexEDS80,
                 FIXUtil.FixMessageVersion.EurexEDS81, FIXUtil.FixMessageVersion.EurexEDS90, FIXUtil.FixMessageVersion.EurexEDS91,
                 FIXUtil.FixMessageVersion.EurexEDS100, FIXUtil.FixMessageVersion.EurexEDS101, FIXUtil.FixMessageVersion.EurexEDS110,
                 FIXUtil.FixMessageVersion.EurexEDS111, FIXUtil.FixMessageVersion.EurexEDS120, FIXUtil.FixMessageVersion.EurexEDS121,
                 FIXUtil.FixMessageVersion.EurexEDS130, FIXUtil.FixMessageVersion.EurexEDS131, FIXUtil.FixMessageVersion.EurexEDS140

                ' Message-level fields come before the group, and every one of them is passed with
                ' True.
                AddTag(lsData, "1187", RefreshIndicator, True)
                AddTag(lsData, "1300", MarketSegmentID, True)
                AddTag(lsData, "48", SecurityID, True)
                AddTag(lsData, "22", SecurityIDSource, True)
                AddTag(lsData, "1227", ProductComplex, True)
                AddTag(lsData, "965", SecurityStatus, True)
                AddTag(lsData, "779", LastUpdateTime, True)
                AddTag(lsData, "268", MDEntries.Count)
                For Each entry In MDEntries
                    ' In this layout 269 is written before 1021. In ParseTag, 1021 therefore
                    ' arrives only after an entry tag of the same member has gone through
                    ' MDEntries.GetActive. 269, 1021, 1173 and 828 are the entry tags written
                    ' without True.
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "1021", entry.MDBookType)
                    AddTag(lsData, "1173", entry.MDSubBookType)
                    AddTag(lsData, "828", entry.TradeType)
                    AddTag(lsData, "336", entry.TradingSessionID, True)
                    AddTag(lsData, "625", entry.TradingSessionSubID, True)
                    ' This layout writes the fast market flag under 28828. EurexEMDI40 and later
                    ' write it under 2447, and ParseTag maps both numbers to FastMarketIndicator.
                    AddTag(lsData, "28828", entry.FastMarketIndicator, True)
                    AddTag(lsData, "326", entry.SecurityTradingStatus, True)
                    AddTag(lsData, "277", entry.TradeCondition, True)
                    AddTag(lsData, "276", entry.QuoteCondition, True)
                    AddTag(lsData, "270", entry.MDEntryPx, True)
                    AddTag(lsData, "271", entry.MDEntrySize, True)
                    AddTag(lsData, "346", entry.NumberOfOrders, True)
                    AddTag(lsData, "1023", entry.MDPriceLevel, True)
                    AddTag(lsData, "29830", entry.MDSecPx, True)
                    AddTag(lsData, "273", entry.MDEntryTime, True)
                    AddTag(lsData, "1020", entry.TradeVolume, True)
                    AddTag(lsData, "28873", entry.NonDisclosedTradeVolume, True)
                    AddTag(lsData, "6139", entry.TotalNumberOfTrades, True)
                Next entry
            ' EurexEMDI40 layout. It is the shared Eurex layout plus 25045 at message level. Each
            ' entry adds 1024 first and 25044, 1174 and 28872, uses 2447 for the fast market flag
            ' and leaves out 6139.
            Case FIXUtil.FixMessageVersion.EurexEMDI40 'eurex

                AddTag(lsData, "1187", RefreshIndicator, True)
                AddTag(lsData, "1300", MarketSegmentID, True)
                AddTag(lsData, "48", SecurityID, True)
                AddTag(lsData, "22", SecurityIDSource, True)
                AddTag(lsData, "1227", ProductComplex, True)
                AddTag(lsData, "965", SecurityStatus, True)
                AddTag(lsData, "25045", TESSecurityStatus, True)
                AddTag(lsData, "779", LastUpdateTime, True)
                AddTag(lsData, "268", MDEntries.Count)
                For Each entry In MDEntries

                    ' 1024 opens each member in this layout, so the first tag of a member is 1024
                    ' rather than 269.
                    AddTag(lsData, "1024", entry.MDOriginType)
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "1021", entry.MDBookType)
                    AddTag(lsData, "1173", entry.MDSubBookType)
                    AddTag(lsData, "828", entry.TradeType)
                    AddTag(lsData, "336", entry.TradingSessionID, True)
                    AddTag(lsData, "625", entry.TradingSessionSubID, True)
                    AddTag(lsData, "25044", entry.TESTradSesStatus, True)
                    AddTag(lsData, "2447", entry.FastMarketIndicator, True)
                    AddTag(lsData, "326", entry.SecurityTradingStatus, True)
                    AddTag(lsData, "1174", entry.SecurityTradingEvent, True)
                    AddTag(lsData, "28872", entry.PotentialSecurityTradingEvent, True)
                    AddTag(lsData, "277", entry.TradeCondition, True)
                    AddTag(lsData, "276", entry.QuoteCondition, True)
                    AddTag(lsData, "270", entry.MDEntryPx, True)
                    AddTag(lsData, "271", entry.MDEntrySize, True)
                    AddTag(lsData, "346", entry.NumberOfOrders, True)
                    AddTag(lsData, "1023", entry.MDPriceLevel, True)
                    AddTag(lsData, "29830", entry.MDSecPx, True)
                    AddTag(lsData, "273", entry.MDEntryTime, True)
                    AddTag(lsData, "1020", entry.TradeVolume, True)
                    AddTag(lsData, "28873", entry.NonDisclosedTradeVolume, True)
                Next entry

            ' EurexEMDI50 layout: the EurexEMDI40 tags plus 6139 at the end of each entry.
            Case FIXUtil.FixMessageVersion.EurexEMDI50
                AddTag(lsData, "1187", RefreshIndicator, True)
                AddTag(lsData, "1300", MarketSegmentID, True)
                AddTag(lsData, "48", SecurityID, True)
                AddTag(lsData, "22", SecurityIDSource, True)
                AddTag(lsData, "1227", ProductComplex, True)
                AddTag(lsData, "965", SecurityStatus, True)
                AddTag(lsData, "25045", TESSecurityStatus, True)
                AddTag(lsData, "779", LastUpdateTime, True)
                AddTag(lsData, "268", MDEntries.Count)
                For Each entry In MDEntries
                    AddTag(lsData, "1024", entry.MDOriginType)
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "1021", entry.MDBookType)
                    AddTag(lsData, "1173", entry.MDSubBookType)
                    AddTag(lsData, "828", entry.TradeType)
                    AddTag(lsData, "336", entry.TradingSessionID, True)
                    AddTag(lsData, "625", entry.TradingSessionSubID, True)
                    AddTag(lsData, "25044", entry.TESTradSesStatus, True)
                    AddTag(lsData, "2447", entry.FastMarketIndicator, True)
                    AddTag(lsData, "326", entry.SecurityTradingStatus, True)
                    AddTag(lsData, "1174", entry.SecurityTradingEvent, True)
                    AddTag(lsData, "28872", entry.PotentialSecurityTradingEvent, True)
                    AddTag(lsData, "277", entry.TradeCondition, True)
                    AddTag(lsData, "276", entry.QuoteCondition, True)
                    AddTag(lsData, "270", entry.MDEntryPx, True)
                    AddTag(lsData, "271", entry.MDEntrySize, True)
                    AddTag(lsData, "346", entry.NumberOfOrders, True)
                    AddTag(lsData, "1023", entry.MDPriceLevel, True)
                    AddTag(lsData, "29830", entry.MDSecPx, True)
                    AddTag(lsData, "273", entry.MDEntryTime, True)
                    AddTag(lsData, "1020", entry.TradeVolume, True)
                    AddTag(lsData, "28873", entry.NonDisclosedTradeVolume, True)
                    AddTag(lsData, "6139", entry.TotalNumberOfTrades, True)
                Next entry

            ' EurexEMDI60 through EurexEMDI140: the EurexEMDI50 layout plus, in each entry, 2705,
            ' 25155 and the multi-leg tags 442 and 28750.
            Case FIXUtil.FixMessageVersion.EurexEMDI60, FIXUtil.FixMessageVersion.EurexEMDI61,
                 FIXUtil.FixMessageVersion.EurexEMDI70, FIXUtil.FixMessageVersion.EurexEMDI71,
                 FIXUtil.FixMessageVersion.EurexEMDI80, FIXUtil.FixMessageVersion.EurexEMDI81,
                 FIXUtil.FixMessageVersion.EurexEMDI90, FIXUtil.FixMessageVersion.EurexEMDI91,
                 FIXUtil.FixMessageVersion.EurexEMDI100, FIXUtil.FixMessageVersion.EurexEMDI101,
                 FIXUtil.FixMessageVersion.EurexEMDI110, FIXUtil.FixMessageVersion.EurexEMDI111,
                 FIXUtil.FixMessageVersion.EurexEMDI120, FIXUtil.FixMessageVersion.EurexEMDI121,
                 FIXUtil.FixMessageVersion.EurexEMDI130, FIXUtil.FixMessageVersion.EurexEMDI131,
                 FIXUtil.FixMessageVersion.EurexEMDI140

                AddTag(lsData, "1187", RefreshIndicator, True)
                AddTag(lsData, "1300", MarketSegmentID, True)
                AddTag(lsData, "48", SecurityID, True)
                AddTag(lsData, "22", SecurityIDSource, True)
                AddTag(lsData, "1227", ProductComplex, True)
                AddTag(lsData, "965", SecurityStatus, True)
                AddTag(lsData, "25045", TESSecurityStatus, True)
                AddTag(lsData, "779", LastUpdateTime, True)
                AddTag(lsData, "268", MDEntries.Count)
                For Each entry In MDEntries
                    AddTag(lsData, "1024", entry.MDOriginType)
                    AddTag(lsData, "269", entry.MDEntryType)
                    AddTag(lsData, "1021", entry.MDBookType)
                    AddTag(lsData, "1173", entry.MDSubBookType)
                    AddTag(lsData, "828", entry.TradeType)
                    AddTag(lsData, "336", entry.TradingSessionID, True)
                    AddTag(lsData, "625", entry.TradingSessionSubID, True)
                    AddTag(lsData, "25044", entry.TESTradSesStatus, True)
                    AddTag(lsData, "2705", entry.MarketCondition, True)
                    AddTag(lsData, "2447", entry.FastMarketIndicator, True)
                    AddTag(lsData, "326", entry.SecurityTradingStatus, True)
                    AddTag(lsData, "1174", entry.SecurityTradingEvent, True)
                    AddTag(lsData, "25155", entry.SoldOutIndicator, True)
                    AddTag(lsData, "28872", entry.PotentialSecurityTradingEvent, True)
                    AddTag(lsData, "277", entry.TradeCondition, True)
                    AddTag(lsData, "442", entry.MultiLegReportingType, True)
                    AddTag(lsData, "28750", entry.MultiLegPriceModel, True)
                    AddTag(lsData, "276", entry.QuoteCondition, True)
                    AddTag(lsData, "270", entry.MDEntryPx, True)
                    AddTag(lsData, "271", entry.MDEntrySize, True)
                    AddTag(lsData, "346", entry.NumberOfOrders, True)
                    AddTag(lsData, "1023", entry.MDPriceLevel, True)
                    AddTag(lsData, "29830", entry.MDSecPx, True)
                    AddTag(lsData, "273", entry.MDEntryTime, True)
                    AddTag(lsData, "1020", entry.TradeVolume, True)
                    AddTag(lsData, "28873", entry.NonDisclosedTradeVolume, True)
                    AddTag(lsData, "6139", entry.TotalNumberOfTrades, True)
                Next entry

        End Select

        ' Encoding.ASCII replaces any character outside the 7-bit range with '?', so a field
        ' holding such characters is not sent as written.
        Return Encoding.ASCII.GetBytes(lsData.ToString)
    End Function

    ''' <summary>
    ''' Stores one received tag and its value and returns whether the tag was recognised.
    ''' Message-level tags overwrite their field, so a repeated tag keeps its last value. Group tags
    ''' go to the member that GetActive returns for that tag number. A tag number means the same
    ''' thing for every version except 1021 and 75, which have their own branches below; any other
    ''' number that needs different handling per layout would need a branch of its own.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        ' The base class sees every tag first. A tag it claims returns True here and never reaches
        ' the cases below, so a number handled in the base cannot be given a snapshot-specific
        ' meaning in this method.
        If (MyBase.ParseTag(piTag, psValue)) Then Return True
        Select Case piTag
            ' Request ID, symbol and CFI code are message-level and simply overwritten.
            Case 262
                MDReqID = psValue
            Case 55
                Symbol = psValue
            Case 461
                CFICode = psValue
            ' Leg tags reach the leg that InstrumentLegs.GetActive returns for the tag number. The
            ' leg count 10010 itself is ignored further down.
            Case 10004
                InstrumentLegs.GetActive(piTag).PromptType = psValue
            Case 10000
                InstrumentLegs.GetActive(piTag).MaturityRollingPrompt = psValue
            Case 541
                InstrumentLegs.GetActive(piTag).MaturityDate = psValue
            Case 10001
                InstrumentLegs.GetActive(piTag).MaturityAveragePrompt = psValue
            Case 387
                TotalVolumeTraded = psValue
            Case 83
                RptSeq = psValue
            Case 911
                TotNumReports = psValue
            Case 1021
                ' Before the entry group (the CME layout, other feeds) 1021 is the message's book
                ' type; inside it (the Eurex layouts) it belongs to the current entry.
                If MDEntries.Count = 0 Then
                    MDBookType = psValue
                Else
                    ' Example: in the Eurex order 268, 269, 1021, the 269 has already gone through
                    ' GetActive when 1021 arrives, so 1021 lands here. In the CME order 1021, 268,
                    ' 269, the 1021 takes the branch above.
                    MDEntries.GetActive(piTag).MDBookType = psValue
                End If
            Case 48
                SecurityID = psValue
            Case 22
                SecurityIDSource = psValue
            Case 1682
                MDSecurityTradingStatus = psValue
            Case 1149
                HighLimitPrice = psValue
            Case 1148
                LowLimitPrice = psValue
            Case 1143
                MaxPriceVariation = psValue
            Case 75
                ' The T4 and LME layouts carry 75 in each entry; other feeds carry it at
                ' message level.
                Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
                    ' Example: with MessageVersion T4, a 75 goes to the current entry's TradeDate;
                    ' with CBOE, the same input sets the message-level TradeDate.
                    Case FIXUtil.FixMessageVersion.T4, FIXUtil.FixMessageVersion.LME
                        MDEntries.GetActive(piTag).TradeDate = psValue
                    Case Else
                        TradeDate = psValue
                End Select
            Case 60
                TransactTime = psValue
            ' From here most cases store entry-level values. Each one passes its own tag number to
            ' MDEntries.GetActive and assigns a field of the member returned, so the group list,
            ' not this method, decides which FIXMDEntry receives the value.
            Case 269
                MDEntries.GetActive(piTag).MDEntryType = psValue
            Case 10054
                MDEntries.GetActive(piTag).MDEntryTASPxType = psValue
            Case 1024
                MDEntries.GetActive(piTag).MDOriginType = psValue
            Case 1173
                MDEntries.GetActive(piTag).MDSubBookType = psValue
            Case 270
                MDEntries.GetActive(piTag).MDEntryPx = psValue
            Case 10013
                MDEntries.GetActive(piTag).MDEntryPxType = psValue
            Case 271
                MDEntries.GetActive(piTag).MDEntrySize = psValue
            Case 272
                MDEntries.GetActive(piTag).MDEntryDate = psValue
            Case 273
                MDEntries.GetActive(piTag).MDEntryTime = psValue
            Case 290
                MDEntries.GetActive(piTag).MDEntryPositionNo = psValue
            Case 59
                MDEntries.GetActive(piTag).TimeInForce = psValue
            Case 37
                MDEntries.GetActive(piTag).OrderID = psValue
            Case 40
                MDEntries.GetActive(piTag).OrdType = psValue
            ' 418 (ICE layout) and 828 (Eurex layouts) both fill TradeType, so a message holding
            ' both keeps the later value.
            Case 418
                MDEntries.GetActive(piTag).TradeType = psValue
            Case 9175
                MDEntries.GetActive(piTag).OrderState = psValue
            Case 9141
                MDEntries.GetActive(piTag).SequenceId = psValue
            Case 9003
                MDEntries.GetActive(piTag).ImpliedIndicator = psValue
            ' 58 is always stored per entry; the ICE and CBOE layouts write it inside the group.
            Case 58
                MDEntries.GetActive(piTag).Text = psValue
            Case 276
                MDEntries.GetActive(piTag).QuoteCondition = psValue
            Case 277
                MDEntries.GetActive(piTag).TradeCondition = psValue
            Case 442
                MDEntries.GetActive(piTag).MultiLegReportingType = psValue
            Case 28750
                MDEntries.GetActive(piTag).MultiLegPriceModel = psValue
            Case 1023
                MDEntries.GetActive(piTag).MDPriceLevel = psValue
            Case 29830
                MDEntries.GetActive(piTag).MDSecPx = psValue
            Case 346
                MDEntries.GetActive(piTag).NumberOfOrders = psValue
            Case 336
                MDEntries.GetActive(piTag).TradingSessionID = psValue
            Case 1020
                MDEntries.GetActive(piTag).TradeVolume = psValue
            Case 274
                MDEntries.GetActive(piTag).TickDirection = psValue
            Case 451
                MDEntries.GetActive(piTag).NetChgPrevDay = psValue
            Case 278
                MDEntries.GetActive(piTag).MDEntryID = psValue
            Case 275
                MDEntries.GetActive(piTag).MDMkt = psValue
            Case 283
                MDEntries.GetActive(piTag).LocationID = psValue
            Case 284
                MDEntries.GetActive(piTag).DeskID = psValue
            Case 286
                MDEntries.GetActive(piTag).OpenCloseSettleFlag = psValue
            Case 18
                MDEntries.GetActive(piTag).ExecInst = psValue
            Case 287
                MDEntries.GetActive(piTag).SellerDays = psValue
            Case 9004
                MDEntries.GetActive(piTag).CustomerSize = psValue
            Case 9005
                MDEntries.GetActive(piTag).ProfessionalSize = psValue
            Case 332
                MDEntries.GetActive(piTag).HighPx = psValue
            Case 333
                MDEntries.GetActive(piTag).LowPx = psValue
            Case 15
                MDEntries.GetActive(piTag).Currency = psValue
            ' 10028 and 5474 are message-level even though they sit among entry cases.
            Case 10028
                PublishTime = psValue
            Case 5474
                AbbreviatedPrice = psValue
            Case 10029
                MDEntries.GetActive(piTag).MDEntryPriceDifferential = psValue
            Case 10036
                MDEntries.GetActive(piTag).MDEntryPremium = psValue
            Case 10039
                MDEntries.GetActive(piTag).MDEntryMarketMakerID = psValue
            Case 7555
                MDEntries.GetActive(piTag).TradeSeqNoSeries = psValue
            Case 7554
                MDEntries.GetActive(piTag).TradeSeqNo = psValue
            Case 10040
                MDEntries.GetActive(piTag).TradeTime = psValue
            Case 10044
                MDEntries.GetActive(piTag).WithDrawn = psValue
            Case 10046
                MDEntries.GetActive(piTag).Deleted = psValue
            Case 10037
                MDEntries.GetActive(piTag).MDEntrySession = psValue
            Case 10035
                MDEntries.GetActive(piTag).MDSource = psValue
            Case 354
                MDEntries.GetActive(piTag).EncodedTextLength = psValue
            Case 355
                MDEntries.GetActive(piTag).EncodedText = psValue
            Case 731
                MDEntries.GetActive(piTag).SettlPriceType = psValue
            Case 5796
                MDEntries.GetActive(piTag).TradingReferenceDate = psValue
            ' This is the entry-level OrderVolumes; 3253 below fills the field of the same name on
            ' a chart row.
            Case 3301
                MDEntries.GetActive(piTag).OrderVolumes = psValue
            Case 3210
                MDEntries.GetActive(piTag)
            ' Chart row fields go two levels down. The active entry is chosen first, then the
            ' active row in that entry's ChartData, and the same tag number is passed at both
            ' levels.
            Case 3212
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).Change = psValue
            Case 3206
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).Numerator = psValue
            Case 3207
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).Denominator = psValue
            Case 3208
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).PriceCode = psValue
            Case 3209
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickValue = psValue
            Case 3280
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).MinPriceIncrement = psValue
            Case 3281
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).Decimals = psValue
            Case 3211
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TradeDate = psValue
            Case 3213
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).MarketModeTime = psValue
            Case 3214
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).MarketMode = psValue
            Case 3216
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).SettlementTime = psValue
            Case 3217
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).SettlementPrice = psValue
            Case 3219
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).HeldSettlementTime = psValue
            Case 3220
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).HeldSettlementPrice = psValue
            Case 3222
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).OpenInterestTime = psValue
            Case 3223
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).OpenInterest = psValue
            Case 3225
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).ClearedVolumeTime = psValue
            Case 3226
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).ClearedVolume = psValue
            Case 3228
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).VWAPTime = psValue
            Case 3229
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).VWAPrice = psValue
            Case 3231
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).QuoteTime = psValue
            Case 3232
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BidPrice = psValue
            Case 3233
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BidRealVolume = psValue
            Case 3234
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BidImpliedVolume = psValue
            Case 3235
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).OfferPrice = psValue
            Case 3236
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).OfferRealVolume = psValue
            Case 3237
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).OfferImpliedVolume = psValue
            Case 3239
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TPOStartTime = psValue
            Case 3240
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TPOPrice = psValue
            Case 3241
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TPOVolume = psValue
            Case 3242
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TPOVolumeAtBid = psValue
            Case 3243
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TPOVolumeAtOffer = psValue
            Case 3244
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TPOIsOpening = psValue
            Case 3245
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TPOIsClosing = psValue
            Case 3247
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TradeTime = psValue
            Case 3248
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TradeVolume = psValue
            Case 3249
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TradePrice = psValue
            Case 3250
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TotalTradedVolume = psValue
            Case 3251
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).DueToSpread = psValue
            Case 3252
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).AtBidOrOffer = psValue
            Case 3253
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).OrderVolumes = psValue
            Case 3254
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarStartTime = psValue
            Case 3255
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarCloseTime = psValue
            Case 3256
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarOpenPrice = psValue
            Case 3257
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarHighPrice = psValue
            Case 3258
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarLowPrice = psValue
            Case 3259
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarClosePrice = psValue
            Case 3260
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarVolume = psValue
            Case 3261
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarBidVolume = psValue
            Case 3262
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarOfferVolume = psValue
            Case 3263
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarTradeCount = psValue
            Case 3264
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarTradesAtBid = psValue
            Case 3265
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BarTradesAtOffer = psValue
            Case 3267
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickChangeStartTime = psValue
            Case 3268
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickChangeCloseTime = psValue
            Case 3269
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickChangeVolume = psValue
            Case 3270
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickChangeBidVolume = psValue
            Case 3271
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickChangeOfferVolume = psValue
            Case 3272
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickChangeTradeCount = psValue
            Case 3273
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickChangeTradesAtBid = psValue
            Case 3274
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).TickChangeTradesAtOffer = psValue
            Case 3276
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).RFQTime = psValue
            Case 3277
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).BuySell = psValue
            Case 3278
                MDEntries.GetActive(piTag).ChartData.GetActive(piTag).Volume = psValue
            Case 3279
                ' 3279 belongs to the entry, not to a chart row, matching its position after the
                ' chart group in the T4 layout.
                MDEntries.GetActive(piTag).EncodedTextCRC = psValue

            ' These instrument fields from the CBOE layout, plus StrikePrice from the LME layout,
            ' are message-level.
            Case 167
                SecurityType = psValue
            Case 200
                MaturityMonthYear = psValue
            Case 205
                MaturityDay = psValue
            Case 201
                PutOrCall = psValue
            Case 202
                StrikePrice = psValue
            Case 207
                SecurityExchange = psValue
            ' 9314 and 746 share OpenInterest. When both are present, the one read last is kept;
            ' the CBOE layout writes both from the same value.
            Case 9316
                LegalMarket = psValue
            Case 9314
                OpenInterest = psValue
            Case 746
                OpenInterest = psValue
            Case 6699
                ApplicationQueueDepth = psValue
            Case 6701
                ApplicationQueueActionTaken = psValue
            ' LME report trailer fields, stored at message level although they follow the entry
            ' group.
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
            Case 10043
                MaturityExchangeRateDate = psValue

            ' Eurex
            Case 1187
                ' Message-level Eurex fields, which precede the group in every Eurex layout. 965
                ' is also written by the T4 layout.
                RefreshIndicator = psValue
            Case 1300
                MarketSegmentID = psValue
            Case 1227
                ProductComplex = psValue
            Case 965
                SecurityStatus = psValue
            Case 779
                LastUpdateTime = psValue
            Case 828
                MDEntries.GetActive(piTag).TradeType = psValue
            Case 625
                MDEntries.GetActive(piTag).TradingSessionSubID = psValue
            Case 2705
                MDEntries.GetActive(piTag).MarketCondition = psValue
            ' The fast market flag is read from either number: 28828 from the shared Eurex layout,
            ' 2447 from EurexEMDI40 onward.
            Case 2447, 28828
                MDEntries.GetActive(piTag).FastMarketIndicator = psValue
            Case 326
                MDEntries.GetActive(piTag).SecurityTradingStatus = psValue
            Case 25044
                MDEntries.GetActive(piTag).TESTradSesStatus = psValue
            Case 1174
                MDEntries.GetActive(piTag).SecurityTradingEvent = psValue
            Case 28872
                MDEntries.GetActive(piTag).PotentialSecurityTradingEvent = psValue
            Case 25155
                MDEntries.GetActive(piTag).SoldOutIndicator = psValue
            Case 28873
                MDEntries.GetActive(piTag).NonDisclosedTradeVolume = psValue
            Case 6139
                MDEntries.GetActive(piTag).TotalNumberOfTrades = psValue
            ' T4 chart request fields 3200 to 3205, stored at message level.
            Case 3200
                TradeDateStart = psValue
            Case 3201
                TradeDateEnd = psValue
            Case 3202
                SessionStartTime = psValue
            Case 3203
                SessionEndTime = psValue
            Case 3204
                ChartType = psValue
            Case 3205
                DataFormat = psValue
            Case 25045
                TESSecurityStatus = psValue


            ' Counts and other tags accepted without storing anything. They fall through to return
            ' True, so they count as recognised rather than reaching Case Else. This method stores
            ' no group count: a member receives a value only through GetActive.
            Case 268,
                 1582,
                 3215,
                 3218,
                 3221,
                 3224,
                 3227,
                 3230,
                 3238,
                 3246,
                 3266,
                 3275,
                 10010
                ' nothing to do for these tags
            Case Else
                ' Any tag that neither the base class nor a case above matched is reported as not
                ' recognised.
                Return False
        End Select
        ' Every matched case, including the empty ones, ends here with True.
        Return True

    End Function

    ' 262
    Public MDReqID As String
    ' 55
    Public Symbol As String
    ' 461
    Public CFICode As String
    ' 10010
    Public InstrumentLegs As MsgFIXRoot.GroupList(Of FIXInstrumentLeg)
    '387
    Public TotalVolumeTraded As String
    ' 83
    Public RptSeq As String

    ' 911
    Public TotNumReports As String
    ' 1021
    Public MDBookType As String

    ' 48
    Public SecurityID As String
    '22
    Public SecurityIDSource As String
    ' 1682

    Public MDSecurityTradingStatus As String
    ''' <summary>
    ''' Repeating group of market data entries, used by every layout. ParseTag fills it one tag at a
    ''' time, and BuildMessageBytes and BuildMessageXML walk it in list order.
    ''' </summary>
    Public MDEntries As MsgFIXRoot.GroupList(Of FIXMDEntry)

    ' 167
    Public SecurityType As String
    ' 200
    Public MaturityMonthYear As String
    ' 205 
    Public MaturityDay As String
    '201
    Public PutOrCall As String
    ' 202
    Public StrikePrice As String
    ' 207
    Public SecurityExchange As String

    ' 9316
    Public LegalMarket As String
    ' 9314
    ' 746
    Public OpenInterest As String

    ' 6699
    Public ApplicationQueueDepth As String
    ' 6701
    Public ApplicationQueueActionTaken As String

    ' 10030
    Public MDReportCode As String

    ' 10031
    Public MDReportName As String
    ' 10032
    Public MDReportVersion As String
    ' 10033
    Public MDReportFragmentNo As String
    ' 10034
    Public MDReportLastFragment As String
    ' 10038
    Public MDEntryTradeType As String


    'Eurex
    ' 1187 
    Public RefreshIndicator As String
    ' 1300
    Public MarketSegmentID As String
    ' 1227
    Public ProductComplex As String
    ' 965
    Public SecurityStatus As String
    ' 779
    Public LastUpdateTime As String
    ' 3200
    Public TradeDateStart As String
    ' 3201
    Public TradeDateEnd As String
    ' 3202
    Public SessionStartTime As String
    ' 3203
    Public SessionEndTime As String
    ' 3204
    Public ChartType As String
    ' 3205
    Public DataFormat As String
    '1149
    Public HighLimitPrice As String
    '1148
    Public LowLimitPrice As String
    '1143
    Public MaxPriceVariation As String
    '75
    Public TradeDate As String
    ' 60
    Public TransactTime As String
    ' 10028
    Public PublishTime As String
    ' 10043
    Public MaturityExchangeRateDate As String
    ' 25045
    Public TESSecurityStatus As String
    ' 5474 
    Public AbbreviatedPrice As String

    ''' <summary>
    ''' Renders the message as an XML element string. Unlike BuildMessageBytes, it does not look at
    ''' MessageVersion: every field is saved, and the node is handed to each leg and entry through
    ''' AddMessageXML. The XML can therefore carry fields that the chosen byte layout leaves out.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim xmlDoc As New XmlDocument
        ' The element is named after the name of MessageType and has no namespace. It is made the
        ' root of the document.
        Dim loNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmlDoc.AppendChild(loNode)

        ' Base attributes are written first, so they come before the snapshot attributes on the
        ' element.
        SaveBaseAttributes(loNode)

        ' Attributes are saved for every field, whether or not a tag set it; what SaveAttribute
        ' does with an empty string is decided in XMLUtil.
        XMLUtil.SaveAttribute(loNode, "MDReqID", MDReqID)
        XMLUtil.SaveAttribute(loNode, "PublishTime", PublishTime)
        XMLUtil.SaveAttribute(loNode, "AbbreviatedPrice", AbbreviatedPrice)
        XMLUtil.SaveAttribute(loNode, "Symbol", Symbol)
        XMLUtil.SaveAttribute(loNode, "CFICode", CFICode)
        XMLUtil.SaveAttribute(loNode, "SecurityType", SecurityType)
        XMLUtil.SaveAttribute(loNode, "MaturityMonthYear", MaturityMonthYear)
        XMLUtil.SaveAttribute(loNode, "MaturityDay", MaturityDay)
        XMLUtil.SaveAttribute(loNode, "PutOrCall", PutOrCall)
        XMLUtil.SaveAttribute(loNode, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(loNode, "SecurityExchange", SecurityExchange)

        ' Legs are handed the node between the instrument attributes and the volume attributes, in
        ' InstrumentLegs order.
        For Each leg In InstrumentLegs
            leg.AddMessageXML(loNode)
        Next

        XMLUtil.SaveAttribute(loNode, "TotalVolumeTraded", TotalVolumeTraded)
        XMLUtil.SaveAttribute(loNode, "RptSeq", RptSeq)
        XMLUtil.SaveAttribute(loNode, "TotNumReports", TotNumReports)
        XMLUtil.SaveAttribute(loNode, "MDBookType", MDBookType)
        XMLUtil.SaveAttribute(loNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(loNode, "SecurityIDSource", SecurityIDSource)
        XMLUtil.SaveAttribute(loNode, "MDSecurityTradingStatus", MDSecurityTradingStatus)

        XMLUtil.SaveAttribute(loNode, "HighLimitPrice", HighLimitPrice)
        XMLUtil.SaveAttribute(loNode, "LowLimitPrice", LowLimitPrice)
        XMLUtil.SaveAttribute(loNode, "MaxPriceVariation", MaxPriceVariation)
        XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(loNode, "TransactTime", TransactTime)

        ' Entries are handed the node in MDEntries order, after the message-level attributes above
        ' and before the remaining ones below.
        For Each entry In MDEntries
            entry.AddMessageXML(loNode)
        Next
        XMLUtil.SaveAttribute(loNode, "LegalMarket", LegalMarket)
        XMLUtil.SaveAttribute(loNode, "OpenInterest", OpenInterest)
        XMLUtil.SaveAttribute(loNode, "ApplicationQueueDepth", ApplicationQueueDepth)
        XMLUtil.SaveAttribute(loNode, "ApplicationQueueActionTaken", ApplicationQueueActionTaken)
        XMLUtil.SaveAttribute(loNode, "MDReportCode", MDReportCode)
        XMLUtil.SaveAttribute(loNode, "MDReportName", MDReportName)
        XMLUtil.SaveAttribute(loNode, "MDReportVersion", MDReportVersion)
        XMLUtil.SaveAttribute(loNode, "MDReportFragmentNo", MDReportFragmentNo)
        XMLUtil.SaveAttribute(loNode, "MDReportLastFragment", MDReportLastFragment)
        XMLUtil.SaveAttribute(loNode, "MDEntryTradeType", MDEntryTradeType)

        XMLUtil.SaveAttribute(loNode, "RefreshIndicator", RefreshIndicator)
        XMLUtil.SaveAttribute(loNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(loNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(loNode, "SecurityStatus", SecurityStatus)
        XMLUtil.SaveAttribute(loNode, "LastUpdateTime", LastUpdateTime)
        XMLUtil.SaveAttribute(loNode, "TradeDateStart", TradeDateStart)
        XMLUtil.SaveAttribute(loNode, "TradeDateEnd", TradeDateEnd)
        XMLUtil.SaveAttribute(loNode, "SessionStartTime", SessionStartTime)
        XMLUtil.SaveAttribute(loNode, "SessionEndTime", SessionEndTime)
        XMLUtil.SaveAttribute(loNode, "ChartType", ChartType)
        XMLUtil.SaveAttribute(loNode, "DataFormat", DataFormat)
        XMLUtil.SaveAttribute(loNode, "MaturityExchangeRateDate", MaturityExchangeRateDate)
        XMLUtil.SaveAttribute(loNode, "TESSecurityStatus", TESSecurityStatus)
        ' OuterXml returns the markup of this element with its attributes and children, with no
        ' XML declaration.
        Return loNode.OuterXml

    End Function

End Class
