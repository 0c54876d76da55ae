' Models repeating FIX groups as plain objects whose public string fields become attributes of one
' XML element per instance. Each constructor starts every string field at "", callers then fill in
' the fields, and AddMessageXML creates an element from poRoot's owning document, appends it under
' poRoot and writes each field through SaveAttribute. FIXLeg and FIXMDEntry also hold GroupList
' collections of other group objects. After writing their own attributes, they call AddMessageXML
' on each item with the new element as root, so nested groups become child elements. A whole
' message tree is built by passing each parent element down as poRoot.
Imports System.Xml

''' <summary>
''' One instrument leg. Its string fields become attributes of a Leg element, and its NestedParties
''' items become child elements of that Leg.
''' </summary>
Public Class FIXLeg
    ''' <summary>
    ''' All leg values are held as strings and written exactly as assigned. Nothing in this class
    ''' parses or checks numbers, dates, ratios or codes, so format rules must be kept by whoever
    ''' fills the fields.
    ''' </summary>
    Public LegSymbol, LegRatioQty, LegSide, LegCFICode, LegSecurityType, LegSecuritySubType, LegSecurityID         As String
    Public LegSecurityIDSource, LegProduct, LegCurrency, LegMaturityMonthYearFormat, LegMaturityMonthYear          As String
    Public LegMaturityDate, LegStrikePrice, LegStrikeCurrency, LegPrice, LegRelatedPrice, LegRelatedPriceType      As String
    Public LegTradingStyle, LegPutOrCall, LegOptionDelta, LegSecurityExchange, LegSecurityGroup, LegSecurityDesc   As String
    Public LegPositionEffect, LegAccount, LegRatioQtyDenominator, LegRatioQtyNumerator, LegRatioPriceDenominator    As String
    Public LegRatioPriceNumerator                                                                                   As String
    ''' <summary>
    ''' Created by the field initializer, so AddMessageXML can enumerate it without a null check. An
    ''' empty list simply adds no child elements.
    ''' </summary>
    Public NestedParties                                                                                            As New MsgFIXRoot.GroupList(Of FIXParty)
    Public LegOptAttribute, LegCoveredOrUncovered, LegRefID, LegSettlmntType, LegFutSettDate, LegLastTradingDate    As String
    Public LegMemoField                                                                                             As String

    ''' <summary>
    ''' Sets every string field to "" so that none starts as Nothing. NestedParties needs no line
    ''' here because its initializer already creates it.
    ''' </summary>
    Public Sub New()
        LegSymbol = ""
        LegRatioQty = ""
        LegSide = ""
        LegCFICode = ""
        LegSecurityType = ""
        LegSecuritySubType = ""
        LegSecurityID = ""
        LegSecurityIDSource = ""
        LegProduct = ""
        LegCurrency = ""
        LegMaturityMonthYearFormat = ""
        LegMaturityMonthYear = ""
        LegMaturityDate = ""
        LegStrikePrice = ""
        LegStrikeCurrency = ""
        LegPrice = ""
        LegRelatedPrice = ""
        LegRelatedPriceType = ""
        LegTradingStyle = ""
        LegPutOrCall = ""
        LegOptionDelta = ""
        LegSecurityExchange = ""
        LegSecurityGroup = ""
        LegSecurityDesc = ""
        LegPositionEffect = ""
        LegAccount = ""
        LegRatioQtyDenominator = ""
        LegRatioQtyNumerator = ""
        LegRatioPriceDenominator = ""
        LegRatioPriceNumerator = ""
        LegOptAttribute = ""
        LegCoveredOrUncovered = ""
        LegRefID = ""
        LegSettlmntType = ""
        LegFutSettDate = ""
        LegLastTradingDate = ""
        LegMemoField = ""
    End Sub

    ''' <summary>
    ''' Writes this leg as a Leg element appended under poRoot. poRoot must be a node inside an
    ''' XmlDocument, because its OwnerDocument creates the element. Passing the XmlDocument itself
    ''' gives an OwnerDocument of Nothing, and the call throws.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)

        ' The empty namespace URI creates Leg with no namespace.
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "Leg", "")
        ' Appending before the attributes are written fixes this Leg's place after any siblings
        ' already under poRoot. Calling AddMessageXML on several legs in turn gives their elements
        ' in call order.
        poRoot.AppendChild(loGroup)

        ' Attribute names match the field names. Attributes appear in the output in the order of
        ' these calls.
        SaveAttribute(loGroup, "LegSymbol", LegSymbol)
        SaveAttribute(loGroup, "LegRatioQty", LegRatioQty)
        SaveAttribute(loGroup, "LegSide", LegSide)
        SaveAttribute(loGroup, "LegCFICode", LegCFICode)
        SaveAttribute(loGroup, "LegSecurityType", LegSecurityType)
        SaveAttribute(loGroup, "LegSecuritySubType", LegSecuritySubType)
        SaveAttribute(loGroup, "LegSecurityID", LegSecurityID)
        SaveAttribute(loGroup, "LegSecurityIDSource", LegSecurityIDSource)
        SaveAttribute(loGroup, "LegProduct", LegProduct)
        SaveAttribute(loGroup, "LegCurrency", LegCurrency)
        SaveAttribute(loGroup, "LegMaturityMonthYearFormat", LegMaturityMonthYearFormat)
        SaveAttribute(loGroup, "LegMaturityMonthYear", LegMaturityMonthYear)
        SaveAttribute(loGroup, "LegMaturityDate", LegMaturityDate)
        SaveAttribute(loGroup, "LegStrikePrice", LegStrikePrice)
        SaveAttribute(loGroup, "LegStrikeCurrency", LegStrikeCurrency)
        SaveAttribute(loGroup, "LegPrice", LegPrice)
        SaveAttribute(loGroup, "LegRelatedPrice", LegRelatedPrice)
        SaveAttribute(loGroup, "LegRelatedPriceType", LegRelatedPriceType)
        SaveAttribute(loGroup, "LegTradingStyle", LegTradingStyle)
        SaveAttribute(loGroup, "LegPutOrCall", LegPutOrCall)
        SaveAttribute(loGroup, "LegOptionDelta", LegOptionDelta)
        SaveAttribute(loGroup, "LegSecurityExchange", LegSecurityExchange)
        SaveAttribute(loGroup, "LegSecurityGroup", LegSecurityGroup)
        SaveAttribute(loGroup, "LegSecurityDesc", LegSecurityDesc)
        SaveAttribute(loGroup, "LegPositionEffect", LegPositionEffect)
        SaveAttribute(loGroup, "LegAccount", LegAccount)
        SaveAttribute(loGroup, "LegRatioQtyDenominator", LegRatioQtyDenominator)
        SaveAttribute(loGroup, "LegRatioQtyNumerator", LegRatioQtyNumerator)
        SaveAttribute(loGroup, "LegRatioPriceDenominator", LegRatioPriceDenominator)
        SaveAttribute(loGroup, "LegRatioPriceNumerator", LegRatioPriceNumerator)
        SaveAttribute(loGroup, "LegOptAttribute", LegOptAttribute)
        SaveAttribute(loGroup, "LegCoveredOrUncovered", LegCoveredOrUncovered)
        SaveAttribute(loGroup, "LegRefID", LegRefID)
        SaveAttribute(loGroup, "LegSettlmntType", LegSettlmntType)
        SaveAttribute(loGroup, "LegFutSettDate", LegFutSettDate)
        SaveAttribute(loGroup, "LegLastTradingDate", LegLastTradingDate)
        SaveAttribute(loGroup, "LegMemoField", LegMemoField)

        ' Nested parties are written only after all leg attributes. Each becomes a child of this
        ' Leg rather than of poRoot, in list order.
        For Each NestedPartiesItem In NestedParties
            NestedPartiesItem.AddMessageXML(loGroup)
        Next
    End Sub
End Class

''' <summary>
''' Lot type group with two string fields, written as attributes of a LotType element. It has no
''' child groups.
''' </summary>
Public Class FIXLotType
    Public LotType, MinLotSize As String

    Public Sub New()
        LotType = ""
        MinLotSize = ""
    End Sub

    ''' <summary>
    ''' Follows the same steps as the other groups: create the LotType element from poRoot's
    ''' document, append it, then write both fields. poRoot must belong to a document for the same
    ''' reason as in FIXLeg.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "LotType", "")
        poRoot.AppendChild(loGroup)

        ' Small groups such as this one call XMLUtil.SaveAttribute by its qualified name, while
        ' FIXLeg and FIXMDEntry call SaveAttribute unqualified.
        XMLUtil.SaveAttribute(loGroup, "LotType", LotType)
        XMLUtil.SaveAttribute(loGroup, "MinLotSize", MinLotSize)
    End Sub
End Class

''' <summary>
''' Market maker parameter group. All six values, including Delta and Vega, are kept as strings and
''' written unchanged, with no numeric parsing or range checks.
''' </summary>
Public Class FIXMarketMakerParameter
    Public ExposureDuration, CumQty, PctCount, Delta, Vega, ProductComplex As String

    Public Sub New()
        ExposureDuration = ""
        CumQty = ""
        PctCount = ""
        Delta = ""
        Vega = ""
        ProductComplex = ""
    End Sub

    ''' <summary>
    ''' Appends a MarketMakerParameter element under poRoot and writes the six fields as attributes
    ''' in the order the fields are declared.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "MarketMakerParameter", "")
        poRoot.AppendChild(loGroup)

        XMLUtil.SaveAttribute(loGroup, "ExposureDuration", ExposureDuration)
        XMLUtil.SaveAttribute(loGroup, "CumQty", CumQty)
        XMLUtil.SaveAttribute(loGroup, "PctCount", PctCount)
        XMLUtil.SaveAttribute(loGroup, "Delta", Delta)
        XMLUtil.SaveAttribute(loGroup, "Vega", Vega)
        XMLUtil.SaveAttribute(loGroup, "ProductComplex", ProductComplex)
    End Sub
End Class

''' <summary>
''' Match rule group of three string fields, written as attributes of a MatchRule element.
''' </summary>
Public Class FIXMatchRule
    Public MatchRuleProductComplex As String
    Public MatchAlgorithm As String
    Public MatchType As String

    Public Sub New()
        MatchRuleProductComplex = ""
        MatchAlgorithm = ""
        MatchType = ""
    End Sub

    ''' <summary>
    ''' Creates and appends the MatchRule element, then writes the product complex, algorithm and
    ''' type in that order.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "MatchRule", "")
        poRoot.AppendChild(loGroup)

        XMLUtil.SaveAttribute(loGroup, "MatchRuleProductComplex", MatchRuleProductComplex)
        XMLUtil.SaveAttribute(loGroup, "MatchAlgorithm", MatchAlgorithm)
        XMLUtil.SaveAttribute(loGroup, "MatchType", MatchType)
    End Sub
End Class

''' <summary>
''' One market data entry. Its many string fields become attributes of an MDEntry element, and its
''' InstrumentLegs and ChartData lists become child elements.
''' </summary>
Public Class FIXMDEntry
    ''' <summary>
    ''' Every entry value, including prices, sizes, times and counts, is a string passed through
    ''' unchanged. No conversion happens before it reaches the XML.
    ''' </summary>
    Public MDUpdateAction, DeleteReason, MDEntryType, MDEntryTASPxType, MDBookType, MDSubBookType, Symbol, MDEntryPx, MDEntryPxType As String
    Public MDEntrySize, MDEntryDate, MDEntryTime, MDSecPx, TimeInForce, OrderID, OrdType, TradeType, OrderState, SequenceId            As String
    Public ImpliedIndicator, TotalVolumeTraded, Text, OpenCloseSettleFlag, RptSeq, QuoteCondition, AlgorithmicTradeIndicator        As String
    Public TradeCondition, MultiLegReportingType, MultiLegPriceModel                                                   As String
    Public MDPriceLevel, NumberOfOrders, SecurityID, SecurityIDSource, TradingSessionID, TickDirection, NetChgPrevDay  As String
    Public TradeVolume, MDQuoteType, AggressorSide, MatchEventIndicator, SettlDate                                 As String
    Public FixingBracket, MDEntryPositionNo, MDEntryID, MDMkt, LocationID                                          As String
    Public DeskID, ExecInst, SellerDays, CustomerSize, ProfessionalSize, HighPx, LowPx, Currency                   As String
    Public MDEntryPriceDifferential, MDEntryPremium, MDEntryMarketMakerID, TradeSeqNoSeries, TradeSeqNo, TradeDate  As String
    Public TradeTime, MatchType, MDEntrySession, MDSource, CFICode As String
    ''' <summary>
    ''' Created with the object, so AddMessageXML can enumerate it without a null check. Its items
    ''' are written as children of MDEntry.
    ''' </summary>
    Public InstrumentLegs As New MsgFIXRoot.GroupList(Of FIXInstrumentLeg)
    Public StrikePrice, TradingSessionSubID As String
    Public MarketCondition, FastMarketIndicator, SecurityTradingStatus, MDGapIndicator, AggressorTimestamp, TransBkdTime As String
    Public NumberOfBuyOrders, NumberOfSellOrders, TotalNumberOfTrades, RestingCxlQty, EncodedTextLength, EncodedText    As String
    Public EncodedTextCRC    As String
    ''' <summary>
    ''' Also created at construction. Its items are written after all instrument legs.
    ''' </summary>
    Public ChartData As New MsgFIXRoot.GroupList(Of FIXChartData)
    Public TradeID, SettlPriceType, TradingReferenceDate, HighLimitPrice, LowLimitPrice, MaxPriceVariation, ApplID     As String
    Public WithDrawn, Deleted, OrderVolumes, MDOriginType, PotentialSecurityTradingEvent, SecurityTradingEvent        As String
    Public NonDisclosedTradeVolume, TESTradSesStatus, SoldOutIndicator, AbbreviatedPrice                               As String

    ''' <summary>
    ''' Sets every declared string field to "". A field the caller never assigns therefore reaches
    ''' SaveAttribute as an empty string rather than Nothing.
    ''' </summary>
    Public Sub New()
        MDUpdateAction = ""
        DeleteReason = ""
        MDEntryType = ""
        MDEntryTASPxType = ""
        MDBookType = ""
        MDSubBookType = ""
        Symbol = ""
        MDEntryPx = ""
        MDEntryPxType = ""
        MDEntrySize = ""
        MDEntryDate = ""
        MDEntryTime = ""
        MDSecPx = ""
        TimeInForce = ""
        OrderID = ""
        OrdType = ""
        TradeType = ""
        OrderState = ""
        SequenceId = ""
        ImpliedIndicator = ""
        TotalVolumeTraded = ""
        Text = ""
        OpenCloseSettleFlag = ""
        RptSeq = ""
        QuoteCondition = ""
        AlgorithmicTradeIndicator = ""
        TradeCondition = ""
        MultiLegReportingType = ""
        MultiLegPriceModel = ""
        MDPriceLevel = ""
        NumberOfOrders = ""
        SecurityID = ""
        SecurityIDSource = ""
        TradingSessionID = ""
        TickDirection = ""
        NetChgPrevDay = ""
        TradeVolume = ""
        MDQuoteType = ""
        AggressorSide = ""
        MatchEventIndicator = ""
        SettlDate = ""
        FixingBracket = ""
        MDEntryPositionNo = ""
        MDEntryID = ""
        MDMkt = ""
        LocationID = ""
        DeskID = ""
        ExecInst = ""
        SellerDays = ""
        CustomerSize = ""
        ProfessionalSize = ""
        HighPx = ""
        LowPx = ""
        Currency = ""
        MDEntryPriceDifferential = ""
        MDEntryPremium = ""
        MDEntryMarketMakerID = ""
        TradeSeqNoSeries = ""
        TradeSeqNo = ""
        TradeDate = ""
        TradeTime = ""
        MatchType = ""
        MDEntrySession = ""
        MDSource = ""
        CFICode = ""
        StrikePrice = ""
        TradingSessionSubID = ""
        MarketCondition = ""
        FastMarketIndicator = ""
        SecurityTradingStatus = ""
        MDGapIndicator = ""
        AggressorTimestamp = ""
        TransBkdTime = ""
        NumberOfBuyOrders = ""
        NumberOfSellOrders = ""
        TotalNumberOfTrades = ""
        RestingCxlQty = ""
        EncodedTextLength = ""
        EncodedText = ""
        EncodedTextCRC = ""
        TradeID = ""
        SettlPriceType = ""
        TradingReferenceDate = ""
        HighLimitPrice = ""
        LowLimitPrice = ""
        MaxPriceVariation = ""
        ApplID = ""
        WithDrawn = ""
        Deleted = ""
        OrderVolumes = ""
        MDOriginType = ""
        PotentialSecurityTradingEvent = ""
        SecurityTradingEvent = ""
        NonDisclosedTradeVolume = ""
        TESTradSesStatus = ""
        SoldOutIndicator = ""
        AbbreviatedPrice = ""
    End Sub

    ''' <summary>
    ''' Builds the MDEntry element under poRoot. Attribute order follows these calls, not the order
    ''' of the field declarations. For example, MDEntryTASPxType is written after MDEntryPxType, and
    ''' SecurityTradingEvent before PotentialSecurityTradingEvent.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "MDEntry", "")
        poRoot.AppendChild(loGroup)

        SaveAttribute(loGroup, "MDUpdateAction", MDUpdateAction)
        SaveAttribute(loGroup, "DeleteReason", DeleteReason)
        SaveAttribute(loGroup, "MDEntryType", MDEntryType)
        SaveAttribute(loGroup, "MDBookType", MDBookType)
        SaveAttribute(loGroup, "MDSubBookType", MDSubBookType)
        SaveAttribute(loGroup, "Symbol", Symbol)
        SaveAttribute(loGroup, "MDEntryPx", MDEntryPx)
        SaveAttribute(loGroup, "MDEntryPxType", MDEntryPxType)
        SaveAttribute(loGroup, "MDEntryTASPxType", MDEntryTASPxType)
        SaveAttribute(loGroup, "MDEntrySize", MDEntrySize)
        SaveAttribute(loGroup, "MDEntryDate", MDEntryDate)
        SaveAttribute(loGroup, "MDEntryTime", MDEntryTime)
        SaveAttribute(loGroup, "MDSecPx", MDSecPx)
        SaveAttribute(loGroup, "TimeInForce", TimeInForce)
        SaveAttribute(loGroup, "OrderID", OrderID)
        SaveAttribute(loGroup, "OrdType", OrdType)
        SaveAttribute(loGroup, "TradeType", TradeType)
        SaveAttribute(loGroup, "OrderState", OrderState)
        SaveAttribute(loGroup, "SequenceId", SequenceId)
        SaveAttribute(loGroup, "ImpliedIndicator", ImpliedIndicator)
        SaveAttribute(loGroup, "TotalVolumeTraded", TotalVolumeTraded)
        SaveAttribute(loGroup, "Text", Text)
        SaveAttribute(loGroup, "OpenCloseSettleFlag", OpenCloseSettleFlag)
        SaveAttribute(loGroup, "RptSeq", RptSeq)
        SaveAttribute(loGroup, "QuoteCondition", QuoteCondition)
        SaveAttribute(loGroup, "AlgorithmicTradeIndicator", AlgorithmicTradeIndicator)
        SaveAttribute(loGroup, "TradeCondition", TradeCondition)
        SaveAttribute(loGroup, "MultiLegReportingType", MultiLegReportingType)
        SaveAttribute(loGroup, "MultiLegPriceModel", MultiLegPriceModel)
        SaveAttribute(loGroup, "MDPriceLevel", MDPriceLevel)
        SaveAttribute(loGroup, "NumberOfOrders", NumberOfOrders)
        SaveAttribute(loGroup, "SecurityID", SecurityID)
        SaveAttribute(loGroup, "SecurityIDSource", SecurityIDSource)
        SaveAttribute(loGroup, "TradingSessionID", TradingSessionID)
        SaveAttribute(loGroup, "TickDirection", TickDirection)
        SaveAttribute(loGroup, "NetChgPrevDay", NetChgPrevDay)
        SaveAttribute(loGroup, "TradeVolume", TradeVolume)
        SaveAttribute(loGroup, "MDQuoteType", MDQuoteType)
        SaveAttribute(loGroup, "AggressorSide", AggressorSide)
        SaveAttribute(loGroup, "MatchEventIndicator", MatchEventIndicator)
        SaveAttribute(loGroup, "SettlDate", SettlDate)
        SaveAttribute(loGroup, "FixingBracket", FixingBracket)
        SaveAttribute(loGroup, "MDEntryPositionNo", MDEntryPositionNo)
        SaveAttribute(loGroup, "MDEntryID", MDEntryID)
        SaveAttribute(loGroup, "MDMkt", MDMkt)
        SaveAttribute(loGroup, "LocationID", LocationID)
        SaveAttribute(loGroup, "DeskID", DeskID)
        SaveAttribute(loGroup, "ExecInst", ExecInst)
        SaveAttribute(loGroup, "SellerDays", SellerDays)
        SaveAttribute(loGroup, "CustomerSize", CustomerSize)
        SaveAttribute(loGroup, "ProfessionalSize", ProfessionalSize)
        SaveAttribute(loGroup, "HighPx", HighPx)
        SaveAttribute(loGroup, "LowPx", LowPx)
        SaveAttribute(loGroup, "Currency", Currency)
        SaveAttribute(loGroup, "MDEntryPriceDifferential", MDEntryPriceDifferential)
        SaveAttribute(loGroup, "MDEntryPremium", MDEntryPremium)
        SaveAttribute(loGroup, "MDEntryMarketMakerID", MDEntryMarketMakerID)
        SaveAttribute(loGroup, "TradeSeqNoSeries", TradeSeqNoSeries)
        SaveAttribute(loGroup, "TradeSeqNo", TradeSeqNo)
        SaveAttribute(loGroup, "TradeDate", TradeDate)
        SaveAttribute(loGroup, "TradeTime", TradeTime)
        SaveAttribute(loGroup, "MatchType", MatchType)
        SaveAttribute(loGroup, "MDEntrySession", MDEntrySession)
        SaveAttribute(loGroup, "MDSource", MDSource)
        ' CFICode and StrikePrice pass False as a third argument to SaveAttribute, as do
        ' WithDrawn, Deleted and OrderVolumes below. All other fields use the two-argument form,
        ' so keep that argument when moving or copying these lines.
        SaveAttribute(loGroup, "CFICode", CFICode, False)
        SaveAttribute(loGroup, "StrikePrice", StrikePrice, False)
        SaveAttribute(loGroup, "TradingSessionSubID", TradingSessionSubID)
        SaveAttribute(loGroup, "MarketCondition", MarketCondition)
        SaveAttribute(loGroup, "FastMarketIndicator", FastMarketIndicator)
        SaveAttribute(loGroup, "SecurityTradingStatus", SecurityTradingStatus)
        SaveAttribute(loGroup, "MDGapIndicator", MDGapIndicator)
        SaveAttribute(loGroup, "AggressorTimestamp", AggressorTimestamp)
        SaveAttribute(loGroup, "TransBkdTime", TransBkdTime)
        SaveAttribute(loGroup, "NumberOfBuyOrders", NumberOfBuyOrders)
        SaveAttribute(loGroup, "NumberOfSellOrders", NumberOfSellOrders)
        SaveAttribute(loGroup, "TotalNumberOfTrades", TotalNumberOfTrades)
        SaveAttribute(loGroup, "RestingCxlQty", RestingCxlQty)
        SaveAttribute(loGroup, "EncodedTextLength", EncodedTextLength)
        SaveAttribute(loGroup, "EncodedText", EncodedText)
        SaveAttribute(loGroup, "EncodedTextCRC", EncodedTextCRC)
        SaveAttribute(loGroup, "TradeID", TradeID)
        SaveAttribute(loGroup, "SettlPriceType", SettlPriceType)
        SaveAttribute(loGroup, "TradingReferenceDate", TradingReferenceDate)
        SaveAttribute(loGroup, "HighLimitPrice", HighLimitPrice)
        SaveAttribute(loGroup, "LowLimitPrice", LowLimitPrice)
        SaveAttribute(loGroup, "MaxPriceVariation", MaxPriceVariation)
        SaveAttribute(loGroup, "ApplID", ApplID)
        ' Uses the same third argument, False, as the CFICode and StrikePrice calls above.
        SaveAttribute(loGroup, "WithDrawn", WithDrawn, False)
        SaveAttribute(loGroup, "Deleted", Deleted, False)
        SaveAttribute(loGroup, "OrderVolumes", OrderVolumes, False)
        SaveAttribute(loGroup, "MDOriginType", MDOriginType)
        SaveAttribute(loGroup, "SecurityTradingEvent", SecurityTradingEvent)
        SaveAttribute(loGroup, "PotentialSecurityTradingEvent", PotentialSecurityTradingEvent)
        SaveAttribute(loGroup, "SoldOutIndicator", SoldOutIndicator)
        SaveAttribute(loGroup, "NonDisclosedTradeVolume", NonDisclosedTradeVolume)
        SaveAttribute(loGroup, "TESTradSesStatus", TESTradSesStatus)
        SaveAttribute(loGroup, "AbbreviatedPrice", AbbreviatedPrice)

        ' Child groups come after all attributes. Every instrument leg is written first, then
        ' every chart data item, each in list order, so leg elements always come before chart data
        ' elements.
        For Each InstrumentLegsItem In InstrumentLegs
            InstrumentLegsItem.AddMessageXML(loGroup)
        Next

        For Each ChartDataItem In ChartData
            ChartDataItem.AddMessageXML(loGroup)
        Next
    End Sub
End Class

''' <summary>
''' Pairs an order ID with a last quantity, written as attributes of an MDOrderIDEntry element.
''' </summary>
Public Class FIXMDOrderIDEntry
    Public OrderID, LastQty As String

    Public Sub New()
        OrderID = ""
        LastQty = ""
    End Sub

    ''' <summary>
    ''' Appends an MDOrderIDEntry element under poRoot and writes OrderID, then LastQty.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "MDOrderIDEntry", "")
        poRoot.AppendChild(loGroup)

        XMLUtil.SaveAttribute(loGroup, "OrderID", OrderID)
        XMLUtil.SaveAttribute(loGroup, "LastQty", LastQty)
    End Sub
End Class

''' <summary>
''' Fee group holding amount, currency, type and basis as strings. It can be built empty or with all
''' four values at once.
''' </summary>
Public Class FIXMiscFees
    Public MiscFeeAmt, MiscFeeCurr, MiscFeeType, MiscFeeBasis As String

    Public Sub New()
        ' The class declares no base type, so this calls Object's constructor.
        MyBase.New()
        MiscFeeAmt = ""
        MiscFeeCurr = ""
        MiscFeeType = ""
        MiscFeeBasis = ""
    End Sub

    ''' <summary>
    ''' Each field is first cleared to "" and then overwritten by the matching argument, so the
    ''' result holds exactly the passed values. A Nothing argument leaves that field Nothing rather
    ''' than "".
    ''' </summary>
    Public Sub New(ByVal psMiscFeeAmt As String, ByVal psMiscFeeCurr As String, ByVal psMiscFeeType As String,
                   ByVal psMiscFeeBasis As String)
        MyBase.New()
        MiscFeeAmt = ""
        MiscFeeCurr = ""
        MiscFeeType = ""
        MiscFeeBasis = ""

        MiscFeeAmt = psMiscFeeAmt
        MiscFeeCurr = psMiscFeeCurr
        MiscFeeType = psMiscFeeType
        MiscFeeBasis = psMiscFeeBasis
    End Sub
    ''' <summary>
    ''' Appends a MiscFees element under poRoot and writes the four fee fields as attributes in
    ''' declaration order.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "MiscFees", "")
        poRoot.AppendChild(loGroup)

        XMLUtil.SaveAttribute(loGroup, "MiscFeeAmt", MiscFeeAmt)
        XMLUtil.SaveAttribute(loGroup, "MiscFeeCurr", MiscFeeCurr)
        XMLUtil.SaveAttribute(loGroup, "MiscFeeType", MiscFeeType)
        XMLUtil.SaveAttribute(loGroup, "MiscFeeBasis", MiscFeeBasis)
    End Sub
End Class

''' <summary>
''' Message type reference group with six string fields, written as attributes of a MsgType element.
''' </summary>
Public Class FIXMsgType

    Public RefMsgType As String
    Public MsgDirection As String
    Public RefApplVerID As String
    Public RefApplExtID As String
    Public RefCstmApplVerID As String
    Public DefaultVerIndicator As String

    ''' <summary>
    ''' Sets all six fields to "" so none is Nothing before the caller assigns values.
    ''' </summary>
    Public Sub New()

        RefMsgType = ""
        MsgDirection = ""
        RefApplVerID = ""
        RefApplExtID = ""
        RefCstmApplVerID = ""
        DefaultVerIndicator = ""

    End Sub

    ''' <summary>
    ''' Takes only RefMsgType, from psRefMsgTypeID, and MsgDirection from the arguments. The other
    ''' four fields stay "" until the caller sets them.
    ''' </summary>
    Public Sub New(ByVal psRefMsgTypeID As String, ByVal psMsgDirection As String)

        RefMsgType = ""
        MsgDirection = ""
        RefApplVerID = ""
        RefApplExtID = ""
        RefCstmApplVerID = ""
        DefaultVerIndicator = ""

        RefMsgType = psRefMsgTypeID
        MsgDirection = psMsgDirection

    End Sub

    ''' <summary>
    ''' Appends a MsgType element under poRoot and writes all six fields, including any left at "".
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)

        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "MsgType", "")
        poRoot.AppendChild(loGroup)

        XMLUtil.SaveAttribute(loGroup, "RefMsgType", RefMsgType)
        XMLUtil.SaveAttribute(loGroup, "MsgDirection", MsgDirection)
        XMLUtil.SaveAttribute(loGroup, "RefApplVerID", RefApplVerID)
        XMLUtil.SaveAttribute(loGroup, "RefApplExtID", RefApplExtID)
        XMLUtil.SaveAttribute(loGroup, "RefCstmApplVerID", RefCstmApplVerID)
        XMLUtil.SaveAttribute(loGroup, "DefaultVerIndicator", DefaultVerIndicator)

    End Sub

End Class

''' <summary>
''' Two-field group naming an order by its original client order ID and its order ID, written as a
''' NotAffectedOrder element.
''' </summary>
Public Class FIXNotAffectedOrder
    Public NotAffOrigClOrdID, NotAffectedOrderID As String

    Public Sub New()
        NotAffOrigClOrdID = ""
        NotAffectedOrderID = ""
    End Sub

    ''' <summary>
    ''' Appends a NotAffectedOrder element under poRoot and writes both IDs as attributes.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "NotAffectedOrder", "")
        poRoot.AppendChild(loGroup)

        XMLUtil.SaveAttribute(loGroup, "NotAffOrigClOrdID", NotAffOrigClOrdID)
        XMLUtil.SaveAttribute(loGroup, "NotAffectedOrderID", NotAffectedOrderID)
    End Sub
End Class

''' <summary>
''' Single-field group holding one security ID, written as a NotAffectedSecurity element.
''' </summary>
Public Class FIXNotAffectedSecurity
    Public NotAffectedSecurityID As String

    Public Sub New()
        NotAffectedSecurityID = ""
    End Sub

    ''' <summary>
    ''' Appends a NotAffectedSecurity element under poRoot with its one attribute.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "NotAffectedSecurity", "")
        poRoot.AppendChild(loGroup)

        XMLUtil.SaveAttribute(loGroup, "NotAffectedSecurityID", NotAffectedSecurityID)
    End Sub
End Class
