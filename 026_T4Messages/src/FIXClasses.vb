' Models FIX component blocks as classes of public string fields, covering trade dates, sequence
' numbers, trade legs, market-data trades, TPOs, bars, tick rules and underlying instruments, and
' writes each of them to XML. Every class with an AddMessageXML method follows one pattern. It
' asks the owner document of the given parent node for a new element, appends that element to the
' parent, then writes each field as an attribute through XMLUtil.SaveAttribute. Classes with
' repeating groups keep them in MsgFIXRoot.GroupList collections. After writing their own
' attributes, they call AddMessageXML on each member with the new element as the parent, so groups
' become nested child elements. Callers fill the fields first and then pass a parent node; none of
' these classes converts or checks a value before handing it on.
Imports System.Xml

#Region "Common Component Blocks"

''' <summary>
''' Pairs an integer tag with its text value. Unlike the other classes here it has no XML method and
''' no parameterless constructor, so both parts must be supplied when it is created.
''' </summary>
Public Class FIXTag
    ''' <summary>
    ''' The -1 default is never observable after construction, because the only constructor assigns
    ''' Tag from its argument.
    ''' </summary>
    Public Tag As Integer = -1
    Public Value As String = ""

    Public Sub New(ByVal piTag As Integer, ByVal psValue As String)
        Tag = piTag
        Value = psValue
    End Sub
End Class

#Region "Trade Capture Report"

''' <summary>
''' Holds one date string and writes it as a TradeDate element whose single attribute is also named
''' TradeDate. A date the caller never sets goes out as the empty string the field starts with.
''' </summary>
Public Class FIXTradeDate
#Region "private attributes"
    Public TradeDate As String = ""
#End Region
#Region "public attributes"
#End Region

#Region "Add Message XML"
    ''' <summary>
    ''' Precondition shared by every AddMessageXML here: poRoot must be a node inside a document. If
    ''' poRoot is the XmlDocument itself, its OwnerDocument is Nothing and the CreateNode call
    ''' throws. Calling the method twice appends a second element rather than updating the first.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TradeDate", "")
        ' Appending before the attributes are written is fine: the same node object is modified
        ' afterwards, so the attributes still show up in the tree.
        poRoot.AppendChild(poChildNode)
        XMLUtil.SaveAttribute(poChildNode, "TradeDate", TradeDate)
    End Sub
#End Region

End Class

''' <summary>
''' Holds a series name and a sequence number and writes them as one TradeSeqNoSeries element
''' carrying two attributes.
''' </summary>
Public Class FixTradeSeqNoSeries

#Region "private attributes"
    Public TradeSeqNoSeries As String = ""
    Public TradeSeqNo As String = ""

#End Region

    ''' <summary>
    ''' Leaves both fields as empty strings, for callers that assign them one by one after
    ''' construction.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Takes the series first and the number second; swapping the arguments swaps the two attribute
    ''' values in the output.
    ''' </summary>
    Sub New(ByVal psSeries As String, ByVal psSeqNo As String)
        TradeSeqNoSeries = psSeries
        TradeSeqNo = psSeqNo
    End Sub

#Region "Add Message XML"
    ''' <summary>
    ''' Attributes appear in call order: series first, then sequence number.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TradeSeqNoSeries", "")
        poRoot.AppendChild(poChildNode)
        XMLUtil.SaveAttribute(poChildNode, "TradeSeqNoSeries", TradeSeqNoSeries)
        XMLUtil.SaveAttribute(poChildNode, "TradeSeqNo", TradeSeqNo)
    End Sub
#End Region
End Class

#End Region

#End Region

#Region "Instrument Components"

''' <summary>
''' Holds the per-leg fields of a trade plus a group of nested parties, and writes them as a
''' TradeLeg element.
''' </summary>
Public Class FIXTradeLeg

#Region "private attributes"

    ''' <summary>
    ''' Unlike every other class in this file, these leg fields have no initializer. Any field the
    ''' caller leaves unset therefore reaches SaveAttribute as Nothing rather than as an empty
    ''' string.
    ''' </summary>
    Public LegSecurityIDSource As String
    Public LegProduct As String
    Public LegSecurityID As String
    Public LegSymbol As String
    Public LegCFICode As String
    Public LegPromptType As String
    Public LegMaturityDate As String
    Public LegMaturityRollingPrompt As String
    Public LegLastPx As String
    Public LegLastQty As String
    Public LegSide As String
    Public LegExecID As String
    Public NoFillsIndex As String
    Public LegRefID As String
    Public LegRatioQty As String
    Public LegSecurityType As String
    Public LegMaturityMonthYear As String
    Public LegStrikePrice As String
    Public LegOptAttribute As String
    Public LegContractMultiplier As String
    Public LegSecurityDesc As String
    Public LegPositionEffect As String
    Public LegCoveredOrUncovered As String
    Public LegPrice As String
    Public LegSettlmntType As String
    Public LegFutSettDate As String
    Public LegAbbreviatedPrice As String
    Public LegFillReported As String
    Public LegID As String
    ''' <summary>
    ''' The group is created together with the leg, so AddMessageXML always has a list to walk; an
    ''' empty group simply adds no child elements.
    ''' </summary>
    Public NestedPartyIDs As New MsgFIXRoot.GroupList(Of FIXParty)

#End Region

#Region "Add Message XML"
    ''' <summary>
    ''' Every leg attribute uses the three-argument SaveAttribute form with False. New leg fields
    ''' should follow the same form so they are handled like the existing ones.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TradeLeg", "")
        poRoot.AppendChild(poChildNode)
        XMLUtil.SaveAttribute(poChildNode, "LegSecurityIDSource", LegSecurityIDSource, False)
        XMLUtil.SaveAttribute(poChildNode, "LegProduct", LegProduct, False)
        XMLUtil.SaveAttribute(poChildNode, "LegSecurityID", LegSecurityID, False)
        XMLUtil.SaveAttribute(poChildNode, "LegSymbol", LegSymbol, False)
        XMLUtil.SaveAttribute(poChildNode, "LegCFICode", LegCFICode, False)
        XMLUtil.SaveAttribute(poChildNode, "LegPromptType", LegPromptType, False)
        XMLUtil.SaveAttribute(poChildNode, "LegMaturityDate", LegMaturityDate, False)
        XMLUtil.SaveAttribute(poChildNode, "LegMaturityRollingPrompt", LegMaturityRollingPrompt, False)
        XMLUtil.SaveAttribute(poChildNode, "LegLastPx", LegLastPx, False)
        XMLUtil.SaveAttribute(poChildNode, "LegLastQty", LegLastQty, False)
        XMLUtil.SaveAttribute(poChildNode, "LegSide", LegSide, False)
        XMLUtil.SaveAttribute(poChildNode, "LegExecID", LegExecID, False)
        XMLUtil.SaveAttribute(poChildNode, "NoFillsIndex", NoFillsIndex, False)
        XMLUtil.SaveAttribute(poChildNode, "LegRefID", LegRefID, False)
        XMLUtil.SaveAttribute(poChildNode, "LegRatioQty", LegRatioQty, False)
        XMLUtil.SaveAttribute(poChildNode, "LegSecurityType", LegSecurityType, False)
        XMLUtil.SaveAttribute(poChildNode, "LegMaturityMonthYear", LegMaturityMonthYear, False)
        XMLUtil.SaveAttribute(poChildNode, "LegStrikePrice", LegStrikePrice, False)
        XMLUtil.SaveAttribute(poChildNode, "LegOptAttribute", LegOptAttribute, False)
        XMLUtil.SaveAttribute(poChildNode, "LegContractMultiplier", LegContractMultiplier, False)
        XMLUtil.SaveAttribute(poChildNode, "LegSecurityDesc", LegSecurityDesc, False)
        XMLUtil.SaveAttribute(poChildNode, "LegPositionEffect", LegPositionEffect, False)
        XMLUtil.SaveAttribute(poChildNode, "LegCoveredOrUncovered", LegCoveredOrUncovered, False)
        XMLUtil.SaveAttribute(poChildNode, "LegPrice", LegPrice, False)
        XMLUtil.SaveAttribute(poChildNode, "LegSettlmntType", LegSettlmntType, False)
        XMLUtil.SaveAttribute(poChildNode, "LegFutSettDate", LegFutSettDate, False)
        XMLUtil.SaveAttribute(poChildNode, "LegAbbreviatedPrice", LegAbbreviatedPrice, False)
        XMLUtil.SaveAttribute(poChildNode, "LegFillReported", LegFillReported, False)
        XMLUtil.SaveAttribute(poChildNode, "LegID", LegID, False)
        ' Parties are written only after all leg attributes, each as a child of the TradeLeg
        ' element rather than of poRoot, in the order they sit in the list.
        For Each nestedPartyID As FIXParty In NestedPartyIDs
            nestedPartyID.AddMessageXML(poChildNode)
        Next
    End Sub
#End Region

End Class

#End Region

#Region "Market Data"

''' <summary>
''' Holds one market-data trade record and writes it as a Trade element. Time is the only attribute
''' written with the two-argument SaveAttribute form; the other six fields pass False as a third
''' argument.
''' </summary>
Public Class FIXTrade
#Region "private attributes"
    Public Time As String = ""
    Public TradeTicks As String = ""
    Public TradeVolume As String = ""
    Public TickValue As String = ""
    Public TotalTradedVolume As String = ""
    Public DueToSpread As String = ""
    Public AtBidOrOffer As String = ""
#End Region
#Region "public attributes"
#End Region

#Region "Add Message XML"
    ''' <summary>
    ''' Example: a FIXTrade with only Time and TradeVolume set still passes all seven fields to
    ''' SaveAttribute. The five untouched fields go through as empty strings, not Nothing, because
    ''' each field starts as "".
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "Trade", "")
        poRoot.AppendChild(poChildNode)
        XMLUtil.SaveAttribute(poChildNode, "Time", Time)
        XMLUtil.SaveAttribute(poChildNode, "TradeTicks", TradeTicks, False)
        XMLUtil.SaveAttribute(poChildNode, "TradeVolume", TradeVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "TickValue", TickValue, False)
        XMLUtil.SaveAttribute(poChildNode, "TotalTradedVolume", TotalTradedVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "DueToSpread", DueToSpread, False)
        XMLUtil.SaveAttribute(poChildNode, "AtBidOrOffer", AtBidOrOffer, False)

    End Sub
#End Region
End Class

''' <summary>
''' Holds one TPO record with the same shape as FIXTrade. TPOStartTime is the only attribute written
''' without the False argument; the volume and opening/closing fields all pass it.
''' </summary>
Public Class FIXTPO
#Region "private attributes"
    Public TPOStartTime As String = ""
    Public TPOTicks As String = ""
    Public TPOVolume As String = ""
    Public TPOVolumeAtBid As String = ""
    Public TPOVolumeAtOffer As String = ""
    Public TPOIsOpening As String = ""
    Public TPOIsClosing As String = ""
#End Region
#Region "public attributes"
#End Region

#Region "Add Message XML"
    ''' <summary>
    ''' The element is named TPO and its attributes are named exactly after the fields. Renaming a
    ''' field here does not change the output unless the string literal in the matching
    ''' SaveAttribute call is changed too.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TPO", "")
        poRoot.AppendChild(poChildNode)
        XMLUtil.SaveAttribute(poChildNode, "TPOStartTime", TPOStartTime)
        XMLUtil.SaveAttribute(poChildNode, "TPOTicks", TPOTicks, False)
        XMLUtil.SaveAttribute(poChildNode, "TPOVolume", TPOVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "TPOVolumeAtBid", TPOVolumeAtBid, False)
        XMLUtil.SaveAttribute(poChildNode, "TPOVolumeAtOffer", TPOVolumeAtOffer, False)
        XMLUtil.SaveAttribute(poChildNode, "TPOIsOpening", TPOIsOpening, False)
        XMLUtil.SaveAttribute(poChildNode, "TPOIsClosing", TPOIsClosing, False)

    End Sub
#End Region
End Class

''' <summary>
''' Holds one bar of trading data. The two time bounds are written with the two-argument form; the
''' four tick prices, three volumes and three trade counts all pass False.
''' </summary>
Public Class FIXTradeBar
#Region "private attributes"
    Public BarStartTime As String = ""
    Public BarCloseTime As String = ""
    Public BarOpenTicks As String = ""
    Public BarHighTicks As String = ""
    Public BarLowTicks As String = ""
    Public BarCloseTicks As String = ""
    Public BarVolume As String = ""
    Public BarBidVolume As String = ""
    Public BarOfferVolume As String = ""
    Public BarTradeCount As String = ""
    Public BarTradesAtBid As String = ""
    Public BarTradesAtOffer As String = ""
#End Region
#Region "public attributes"
#End Region

#Region "Add Message XML"
    ''' <summary>
    ''' Start time is written before close time, then the open, high, low and close ticks in that
    ''' order, then volumes and counts. The attribute order in the output follows these calls.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TradeBar", "")
        poRoot.AppendChild(poChildNode)
        XMLUtil.SaveAttribute(poChildNode, "BarStartTime", BarStartTime)
        XMLUtil.SaveAttribute(poChildNode, "BarCloseTime", BarCloseTime)
        XMLUtil.SaveAttribute(poChildNode, "BarOpenTicks", BarOpenTicks, False)
        XMLUtil.SaveAttribute(poChildNode, "BarHighTicks", BarHighTicks, False)
        XMLUtil.SaveAttribute(poChildNode, "BarLowTicks", BarLowTicks, False)
        XMLUtil.SaveAttribute(poChildNode, "BarCloseTicks", BarCloseTicks, False)
        XMLUtil.SaveAttribute(poChildNode, "BarVolume", BarVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "BarBidVolume", BarBidVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "BarOfferVolume", BarOfferVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "BarTradeCount", BarTradeCount, False)
        XMLUtil.SaveAttribute(poChildNode, "BarTradesAtBid", BarTradesAtBid, False)
        XMLUtil.SaveAttribute(poChildNode, "BarTradesAtOffer", BarTradesAtOffer, False)
    End Sub
#End Region
End Class

''' <summary>
''' Carries the same time, volume and trade-count fields as FIXTradeBar but none of its four
''' tick-price fields, and writes them under the element name TickChange.
''' </summary>
Public Class FIXTickChange

#Region "private attributes"
    Public BarStartTime As String = ""
    Public BarCloseTime As String = ""
    Public BarVolume As String = ""
    Public BarBidVolume As String = ""
    Public BarOfferVolume As String = ""
    Public BarTradeCount As String = ""
    Public BarTradesAtBid As String = ""
    Public BarTradesAtOffer As String = ""
#End Region

#Region "Add Message XML"

    ''' <summary>
    ''' The attribute names match those FIXTradeBar writes for the same fields. The two classes
    ''' differ in output only by element name and by the missing tick prices.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TickChange", "")
        poRoot.AppendChild(poChildNode)

        XMLUtil.SaveAttribute(poChildNode, "BarStartTime", BarStartTime)
        XMLUtil.SaveAttribute(poChildNode, "BarCloseTime", BarCloseTime)
        XMLUtil.SaveAttribute(poChildNode, "BarVolume", BarVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "BarBidVolume", BarBidVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "BarOfferVolume", BarOfferVolume, False)
        XMLUtil.SaveAttribute(poChildNode, "BarTradeCount", BarTradeCount, False)
        XMLUtil.SaveAttribute(poChildNode, "BarTradesAtBid", BarTradesAtBid, False)
        XMLUtil.SaveAttribute(poChildNode, "BarTradesAtOffer", BarTradesAtOffer, False)
    End Sub
#End Region

End Class


''' <summary>
''' Holds a tick-table reference and a trade type and writes both as attributes of a TesTickRule
''' element, each through the two-argument SaveAttribute form.
''' </summary>
Public Class FIXTesTickRule
#Region "private attributes"

    Public RefTickTableID As String = ""
    Public TrdType As String = ""

#End Region
#Region "public attributes"

#End Region

#Region "Add Message XML"

    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TesTickRule", "")
        poRoot.AppendChild(poChildNode)

        XMLUtil.SaveAttribute(poChildNode, "RefTickTableID", RefTickTableID)
        XMLUtil.SaveAttribute(poChildNode, "TrdType", TrdType)
    End Sub
#End Region
End Class


''' <summary>
''' Holds a price range with its tick increment and rule identifier, plus a group of scopes the rule
''' applies to.
''' </summary>
Public Class FIXTickRule


#Region "private attributes"

    Public TickRuleProductComplex As String = ""
    Public StartTickPriceRange As String = ""
    Public EndTickPriceRange As String = ""
    Public TickIncrement As String = ""
    Public TickRuleID As String = ""
    ''' <summary>
    ''' The scope list is created with the rule, so the loop in AddMessageXML never meets Nothing;
    ''' with no scopes added, the TickRule element gets attributes only.
    ''' </summary>
    Public TickRuleScopes As New MsgFIXRoot.GroupList(Of FIXTickRuleScope)
#End Region
#Region "public attributes"

#End Region

#Region "Add Message XML"

    ''' <summary>
    ''' Example: a rule with TickIncrement set to "5" and two entries in TickRuleScopes produces one
    ''' TickRule element with five attributes. Inside it come two TickRuleScope child elements, in
    ''' list order.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TickRule", "")
        poRoot.AppendChild(poChildNode)

        XMLUtil.SaveAttribute(poChildNode, "TickRuleProductComplex", TickRuleProductComplex)
        XMLUtil.SaveAttribute(poChildNode, "StartTickPriceRange", StartTickPriceRange)
        XMLUtil.SaveAttribute(poChildNode, "EndTickPriceRange", EndTickPriceRange)
        XMLUtil.SaveAttribute(poChildNode, "TickIncrement", TickIncrement)
        XMLUtil.SaveAttribute(poChildNode, "TickRuleID", TickRuleID)

        ' Each scope receives the new TickRule element as its parent, which is what nests scopes
        ' under their rule instead of beside it.
        For Each tickRuleScope As FIXTickRuleScope In TickRuleScopes
            tickRuleScope.AddMessageXML(poChildNode)
        Next
    End Sub

#End Region

End Class

''' <summary>
''' Holds one scope entry, a product-complex value and a trade type, and writes it as a
''' TickRuleScope element under whatever node it is given; within this file that node is the
''' TickRule element. The field names overlap with FIXTickRule and FIXTesTickRule, but each object
''' keeps its own values.
''' </summary>
Public Class FIXTickRuleScope

    Public TickRuleProductComplex As String = ""
    Public TrdType As String = ""

#Region "Add Message XML"
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "TickRuleScope", "")
        poRoot.AppendChild(poChildNode)

        XMLUtil.SaveAttribute(poChildNode, "TickRuleProductComplex", TickRuleProductComplex)
        XMLUtil.SaveAttribute(poChildNode, "TrdType", TrdType)
    End Sub
#End Region
End Class

#End Region

#Region "Instrument"

''' <summary>
''' Holds a broad instrument definition: about a hundred flat string fields plus three repeating
''' groups for stipulations, alternate security IDs and block details. It writes all of them as one
''' Underlying element.
''' </summary>
Public Class FIXUnderlying
#Region "Private Attributes"
    Public UnderlyingSymbol As String = ""
    Public UnderlyingSecurityType As String = ""
    Public UnderlyingSecuritySubType As String = ""
    Public UnderlyingSecurityDes As String = ""
    Public UnderlyingMaturityMonthYear As String = ""
    Public UnderlyingMaturityDay As String = ""
    Public UnderlyingCouponRate As String = ""
    Public UnderlyingDatedDate As String = ""
    Public UnderlyingInterestAccrualDate As String = ""
    Public UnderlyingIssueDate As String = ""
    Public UnderlyingRepurchaseRate As String = ""
    Public UnderlyingFactor As String = ""
    Public UnderlyingCreditRating As String = ""
    Public UnderlyingInstrRegistry As String = ""
    Public UnderlyingUnitOfMeasure As String = ""
    Public UnderlyingPutOrCall As String = ""
    Public UnderlyingStrikePrice As String = ""
    Public UnderlyingSecurityExchange As String = ""
    Public RatioQty As String = ""
    Public UnderlyingContractMultiplier As String = ""
    Public Side As String = ""
    Public TradingGroupInfo As String = ""
    Public SecurityTradingStatus As String = ""
    Public UnderlyingCurrency As String = ""
    Public UnderlyingSettlMethod As String = ""
    Public IncrementPrice As String = ""
    Public MinPrice As String = ""
    Public MaxPrice As String = ""
    Public IncrementQty As String = ""
    Public OffExchangeIncrementPrice As String = ""
    Public OffExchangeIncrementQty As String = ""
    Public LotSize As String = ""
    Public ContractSize As String = ""
    Public NumOfDecimalPrice As String = ""
    Public Granularity As String = ""
    Public NumOfDecimalQty As String = ""
    Public BaseNumLots As String = ""
    Public TickValue As String = ""
    Public ProductId As String = ""
    Public HedgeProductID As String = ""
    Public ClearedAlias As String = ""
    Public Denominator As String = ""
    Public InitialMargin As String = ""
    Public ProductType As String = ""
    Public ImpliedType As String = ""
    Public PrimaryLegSymbol As String = ""
    Public SecondaryLegSymbol As String = ""
    Public UnderlyingMarketSegmentID As String = ""
    Public UnderlyingSecurityID As String = ""
    Public UnderlyingSecurityIDSource As String = ""
    Public UnderlyingEndValue As String = ""
    Public IncrementStrike As String = ""
    Public MinStrike As String = ""
    Public MaxStrike As String = ""
    Public UnderlyingAccruedPremiumAmt As String = ""
    Public UnderlyingEventPaymentAmt As String = ""
    Public UnderlyingAlignmentInterestRate As String = ""
    Public UnderlyingRepurchaseDate As String = ""
    Public UnderlyingInterpolationFactor As String = ""
    Public OverrideBlockMin As String = ""
    Public StartDate As String = ""
    Public EndDate As String = ""
    Public StrikeExerciseStyle As String = ""
    Public ProductName As String = ""
    Public ProductDescr As String = ""
    Public Clearable As String = ""
    Public HedgeOnly As String = ""
    Public HomeExchange As String = ""
    Public IsDividendAdjusted As String = ""
    Public StripType As String = ""
    Public StripID As String = ""
    Public StripName As String = ""
    Public BlockOnly As String = ""
    Public FlexAllowed As String = ""
    Public GTAllowed As String = ""
    Public FlexStrikeAllowed As String = ""
    Public HubID As String = ""
    Public HubName As String = ""
    Public HubAlias As String = ""
    Public PhysicalCode As String = ""
    Public MiFIDRegulatedMarket As String = ""
    Public AONAllowed As String = ""
    ''' <summary>
    ''' The group fields are declared between plain strings. Declaration position has no effect on
    ''' output: AddMessageXML writes all attributes first and all groups after them.
    ''' </summary>
    Public UnderlyingStips As New MsgFIXRoot.GroupList(Of FIXUnderlyingStip)
    Public UnderlyingSecurityAltID As New MsgFIXRoot.GroupList(Of FIXSecurityAltID)
    Public UnderlyingCFICode As String = ""
    Public UnderlyingMaturitDate As String = ""
    Public ScreenLastTradeDate As String = ""
    Public LegacyTickValue As String = ""
    Public HedgeMarketID As String = ""
    Public PriceDenomination As String = ""
    Public PriceUnit As String = ""
    Public NumOfDecimalsStrikePrice As String = ""
    Public NumOfCycles As String = ""
    Public LotSizeMultiplier As String = ""
    ''' <summary>
    ''' Like the other groups, this list exists from construction, so the block-details loop runs
    ''' safely even when the caller adds nothing.
    ''' </summary>
    Public BlockDetails As New MsgFIXRoot.GroupList(Of FIXBlockDetails)
    Public TestMarketIndicator As String = ""
    Public UDSAllowed As String = ""
    Public RefSprdProductID As String = ""
    Public MarketTransparencyType As String = ""
    Public ProductGroup As String = ""
    Public NonCommoditizedMarket As String = ""
    Public ScreenTickValue As String = ""
    Public BlockTickValue As String = ""
#End Region

#Region "Add Message XML"
    ''' <summary>
    ''' Attribute order here is the order of the SaveAttribute calls, not the order of the
    ''' declarations. For example, ProductName is declared between StrikeExerciseStyle and
    ''' ProductDescr but is written after ScreenLastTradeDate. A new field needs both a declaration
    ''' and its own call here; a declared field with no call never reaches the XML.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As XmlNode)

        ' As in the other classes, poRoot must belong to a document, because the element is
        ' created through poRoot.OwnerDocument.
        Dim poChildNode As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "Underlying", "")

        poRoot.AppendChild(poChildNode)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingSymbol", UnderlyingSymbol)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingSecurityType", UnderlyingSecurityType)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingSecuritySubType", UnderlyingSecuritySubType)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingSecurityDes", UnderlyingSecurityDes)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingMaturityMonthYear", UnderlyingMaturityMonthYear)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingMaturityDay", UnderlyingMaturityDay)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingCouponRate", UnderlyingCouponRate)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingDatedDate", UnderlyingDatedDate)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingInterestAccrualDate", UnderlyingInterestAccrualDate)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingIssueDate", UnderlyingIssueDate)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingRepurchaseRate", UnderlyingRepurchaseRate)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingFactor", UnderlyingFactor)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingCreditRating", UnderlyingCreditRating)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingInstrRegistry", UnderlyingInstrRegistry)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingUnitOfMeasure", UnderlyingUnitOfMeasure)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingPutOrCall", UnderlyingPutOrCall)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingStrikePrice", UnderlyingStrikePrice)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingSecurityExchange", UnderlyingSecurityExchange)
        XMLUtil.SaveAttribute(poChildNode, "RatioQty", RatioQty)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingContractMultiplier", UnderlyingContractMultiplier)
        XMLUtil.SaveAttribute(poChildNode, "Side", Side)
        XMLUtil.SaveAttribute(poChildNode, "TradingGroupInfo", TradingGroupInfo)
        XMLUtil.SaveAttribute(poChildNode, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingCurrency", UnderlyingCurrency)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingSettlMethod", UnderlyingSettlMethod)
        XMLUtil.SaveAttribute(poChildNode, "IncrementPrice", IncrementPrice)
        XMLUtil.SaveAttribute(poChildNode, "MinPrice", MinPrice)
        XMLUtil.SaveAttribute(poChildNode, "MaxPrice", MaxPrice)
        XMLUtil.SaveAttribute(poChildNode, "IncrementQty", IncrementQty)
        XMLUtil.SaveAttribute(poChildNode, "OffExchangeIncrementPrice", OffExchangeIncrementPrice)
        XMLUtil.SaveAttribute(poChildNode, "OffExchangeIncrementQty", OffExchangeIncrementQty)
        XMLUtil.SaveAttribute(poChildNode, "LotSize", LotSize)
        XMLUtil.SaveAttribute(poChildNode, "ContractSize", ContractSize)
        XMLUtil.SaveAttribute(poChildNode, "NumOfDecimalPrice", NumOfDecimalPrice)
        XMLUtil.SaveAttribute(poChildNode, "Granularity", Granularity)
        XMLUtil.SaveAttribute(poChildNode, "NumOfDecimalQty", NumOfDecimalQty)
        XMLUtil.SaveAttribute(poChildNode, "BaseNumLots", BaseNumLots)
        XMLUtil.SaveAttribute(poChildNode, "TickValue", TickValue)
        XMLUtil.SaveAttribute(poChildNode, "ProductId", ProductId)
        XMLUtil.SaveAttribute(poChildNode, "HedgeProductID", HedgeProductID)
        XMLUtil.SaveAttribute(poChildNode, "ClearedAlias", ClearedAlias)
        XMLUtil.SaveAttribute(poChildNode, "Denominator", Denominator)
        XMLUtil.SaveAttribute(poChildNode, "InitialMargin", InitialMargin)
        XMLUtil.SaveAttribute(poChildNode, "ProductType", ProductType)
        XMLUtil.SaveAttribute(poChildNode, "ImpliedType", ImpliedType)
        XMLUtil.SaveAttribute(poChildNode, "PrimaryLegSymbol", PrimaryLegSymbol)
        XMLUtil.SaveAttribute(poChildNode, "SecondaryLegSymbol", SecondaryLegSymbol)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingMarketSegmentID", UnderlyingMarketSegmentID)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingSecurityID", UnderlyingSecurityID)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingSecurityIDSource", UnderlyingSecurityIDSource)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingEndValue", UnderlyingEndValue)
        XMLUtil.SaveAttribute(poChildNode, "IncrementStrike", IncrementStrike)
        XMLUtil.SaveAttribute(poChildNode, "MinStrike", MinStrike)
        XMLUtil.SaveAttribute(poChildNode, "MaxStrike", MaxStrike)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingAccruedPremiumAmt", UnderlyingAccruedPremiumAmt)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingEventPaymentAmt", UnderlyingEventPaymentAmt)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingAlignmentInterestRate", UnderlyingAlignmentInterestRate)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingRepurchaseDate", UnderlyingRepurchaseDate)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingInterpolationFactor", UnderlyingInterpolationFactor)
        XMLUtil.SaveAttribute(poChildNode, "OverrideBlockMin", OverrideBlockMin)
        XMLUtil.SaveAttribute(poChildNode, "StartDate", StartDate)
        XMLUtil.SaveAttribute(poChildNode, "EndDate", EndDate)
        XMLUtil.SaveAttribute(poChildNode, "StrikeExerciseStyle", StrikeExerciseStyle)
        XMLUtil.SaveAttribute(poChildNode, "ProductDescr", ProductDescr)
        XMLUtil.SaveAttribute(poChildNode, "Clearable", Clearable)
        XMLUtil.SaveAttribute(poChildNode, "HedgeOnly", HedgeOnly)
        XMLUtil.SaveAttribute(poChildNode, "HomeExchange", HomeExchange)
        XMLUtil.SaveAttribute(poChildNode, "IsDividendAdjusted", IsDividendAdjusted)
        XMLUtil.SaveAttribute(poChildNode, "StripType", StripType)
        XMLUtil.SaveAttribute(poChildNode, "StripID", StripID)
        XMLUtil.SaveAttribute(poChildNode, "StripName", StripName)
        XMLUtil.SaveAttribute(poChildNode, "BlockOnly", BlockOnly)
        XMLUtil.SaveAttribute(poChildNode, "FlexAllowed", FlexAllowed)
        XMLUtil.SaveAttribute(poChildNode, "GTAllowed", GTAllowed)
        XMLUtil.SaveAttribute(poChildNode, "FlexStrikeAllowed", FlexStrikeAllowed)
        XMLUtil.SaveAttribute(poChildNode, "HubID", HubID)
        XMLUtil.SaveAttribute(poChildNode, "HubName", HubName)
        XMLUtil.SaveAttribute(poChildNode, "HubAlias", HubAlias)
        XMLUtil.SaveAttribute(poChildNode, "PhysicalCode", PhysicalCode)
        XMLUtil.SaveAttribute(poChildNode, "MiFIDRegulatedMarket", MiFIDRegulatedMarket)
        XMLUtil.SaveAttribute(poChildNode, "AONAllowed", AONAllowed)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingCFICode", UnderlyingCFICode)
        XMLUtil.SaveAttribute(poChildNode, "UnderlyingMaturitDate", UnderlyingMaturitDate)
        XMLUtil.SaveAttribute(poChildNode, "ScreenLastTradeDate", ScreenLastTradeDate)
        XMLUtil.SaveAttribute(poChildNode, "ProductName", ProductName)
        XMLUtil.SaveAttribute(poChildNode, "LegacyTickValue", LegacyTickValue)
        XMLUtil.SaveAttribute(poChildNode, "HedgeMarketID", HedgeMarketID)
        XMLUtil.SaveAttribute(poChildNode, "PriceDenomination", PriceDenomination)
        XMLUtil.SaveAttribute(poChildNode, "PriceUnit", PriceUnit)
        XMLUtil.SaveAttribute(poChildNode, "NumOfDecimalsStrikePrice", NumOfDecimalsStrikePrice)
        XMLUtil.SaveAttribute(poChildNode, "NumOfCycles", NumOfCycles)
        XMLUtil.SaveAttribute(poChildNode, "LotSizeMultiplier", LotSizeMultiplier)
        XMLUtil.SaveAttribute(poChildNode, "TestMarketIndicator", TestMarketIndicator)
        ' From this attribute to the end of the list, the three-argument form with False is used;
        ' every attribute above uses the two-argument form. New fields should go in the group
        ' whose form they are meant to share.
        XMLUtil.SaveAttribute(poChildNode, "UDSAllowed", UDSAllowed, False)
        XMLUtil.SaveAttribute(poChildNode, "RefSprdProductID", RefSprdProductID, False)
        XMLUtil.SaveAttribute(poChildNode, "MarketTransparencyType", MarketTransparencyType, False)
        XMLUtil.SaveAttribute(poChildNode, "ProductGroup", ProductGroup, False)
        XMLUtil.SaveAttribute(poChildNode, "NonCommoditizedMarket", NonCommoditizedMarket, False)
        XMLUtil.SaveAttribute(poChildNode, "ScreenTickValue", ScreenTickValue, False)
        XMLUtil.SaveAttribute(poChildNode, "BlockTickValue", BlockTickValue, False)

        ' Groups are written in a fixed order: stipulations, then alternate security IDs, then
        ' block details. Each member gets the Underlying element as its parent, so all of them
        ' nest inside it.
        For Each item As FIXUnderlyingStip In UnderlyingStips
            item.AddMessageXML(poChildNode)
        Next

        For Each item As FIXSecurityAltID In UnderlyingSecurityAltID
            item.AddMessageXML(poChildNode)
        Next

        ' An empty group adds nothing, so an Underlying with no block details ends right after its
        ' last alternate security ID child.
        For Each item As FIXBlockDetails In BlockDetails
            item.AddMessageXML(poChildNode)
        Next

    End Sub
#End Region

End Class
#End Region
