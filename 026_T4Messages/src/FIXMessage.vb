' Provides plain data holders that each write themselves into an existing XML tree as one child
' element, with attributes carrying their public string fields. Callers set the fields, then pass
' a parent node to AddMessageXML. That method creates the element from the parent's owning
' document, appends it under the parent, and writes one attribute per field through
' XMLUtil.SaveAttribute from the imported T4.XMLAPI namespace. No class holds state beyond its
' fields, and nothing here reads XML back. The fixed element and attribute strings, not the field
' names, decide what a reader of the output sees.
Imports T4.XMLAPI


''' <summary>
''' Holds the widest set of values in this file, all as strings, so a caller can fill only the group
''' it has (quote, trade, bar, tick change and so on) and leave the rest at their empty default.
''' </summary>
Public Class FIXChartData

    ''' <summary>
    ''' Unlike every other field of this class, this one is written without the trailing False
    ''' argument, so it gets whatever default handling XMLUtil.SaveAttribute applies.
    ''' </summary>
    Public Change As String = ""
    Public TradeDate As String = ""
    Public MarketModeTime As String = ""
    Public MarketMode As String = ""
    Public SettlementTime As String = ""
    ''' <summary>
    ''' Written under the attribute name "Settlement", not the field name, so XML readers must look
    ''' for "Settlement".
    ''' </summary>
    Public SettlementPrice As String = ""
    Public HeldSettlementTime As String = ""
    ''' <summary>
    ''' Written as the attribute "HeldSettlement", matching the attribute name that
    ''' FIXHeldSettlement also uses for its own value.
    ''' </summary>
    Public HeldSettlementPrice As String = ""
    Public OpenInterestTime As String = ""
    Public OpenInterest As String = ""
    Public ClearedVolumeTime As String = ""
    Public ClearedVolume As String = ""
    Public VWAPTime As String = ""
    Public VWAPrice As String = ""
    Public QuoteTime As String = ""
    Public BidPrice As String = ""
    Public BidRealVolume As String = ""
    Public BidImpliedVolume As String = ""
    Public OfferPrice As String = ""
    Public OfferRealVolume As String = ""
    Public OfferImpliedVolume As String = ""
    Public TPOStartTime As String = ""
    Public TPOPrice As String = ""
    Public TPOVolume As String = ""
    Public TPOVolumeAtBid As String = ""
    Public TPOVolumeAtOffer As String = ""
    Public TPOIsOpening As String = ""
    Public TPOIsClosing As String = ""
    Public TradeTime As String = ""
    Public TradePrice As String = ""
    Public TradeVolume As String = ""
    Public TotalTradedVolume As String = ""
    Public DueToSpread As String = ""
    Public AtBidOrOffer As String = ""
    Public OrderVolumes As String = ""
    Public BarStartTime As String = ""
    Public BarCloseTime As String = ""
    Public BarOpenPrice As String = ""
    Public BarHighPrice As String = ""
    Public BarLowPrice As String = ""
    Public BarClosePrice As String = ""
    Public BarVolume As String = ""
    Public BarBidVolume As String = ""
    Public BarOfferVolume As String = ""
    Public BarTradeCount As String = ""
    Public BarTradesAtBid As String = ""
    Public BarTradesAtOffer As String = ""
    Public TickChangeStartTime As String = ""
    Public TickChangeCloseTime As String = ""
    Public TickChangeVolume As String = ""
    Public TickChangeBidVolume As String = ""
    Public TickChangeOfferVolume As String = ""
    Public TickChangeTradeCount As String = ""
    Public TickChangeTradesAtBid As String = ""
    Public TickChangeTradesAtOffer As String = ""
    Public RFQTime As String = ""
    Public BuySell As String = ""
    Public Volume As String = ""
    ''' <summary>
    ''' The last six fields are declared in one order but written in another; MinPriceIncrement and
    ''' Decimals go out before Numerator and Denominator.
    ''' </summary>
    Public Numerator As String = ""
    Public Denominator As String = ""
    Public MinPriceIncrement As String = ""
    Public Decimals As String = ""
    Public PriceCode As String = ""
    Public TickValue As String = ""

    ''' <summary>
    ''' Appends a new "ChartData" element under poRoot on each call, so calling it twice on one
    ''' parent yields two sibling elements with the same content. poRoot must be a node inside a
    ''' document: an XmlDocument passed directly has no OwnerDocument, so the first line would throw
    ''' a NullReferenceException, as it would for a Nothing poRoot.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        ' The node is created by the parent's own document because System.Xml refuses to append a
        ' node that belongs to a different XmlDocument. The empty namespace argument puts the
        ' element in no namespace.
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "ChartData", "")
        ' The element is attached before any attribute is written, so if a SaveAttribute call
        ' throws partway, the parent is left with a partly filled element.
        poRoot.AppendChild(oMessage)
        ' The only call without the third argument; each later call passes False explicitly.
        XMLUtil.SaveAttribute(oMessage, "Change", Me.Change)
        XMLUtil.SaveAttribute(oMessage, "TradeDate", Me.TradeDate, False)
        XMLUtil.SaveAttribute(oMessage, "MarketModeTime", Me.MarketModeTime, False)
        XMLUtil.SaveAttribute(oMessage, "MarketMode", Me.MarketMode, False)
        XMLUtil.SaveAttribute(oMessage, "SettlementTime", Me.SettlementTime, False)
        ' Attribute names are literal strings, so renaming a field does not change the XML, and
        ' changing a string here changes the output format without any compile error.
        XMLUtil.SaveAttribute(oMessage, "Settlement", Me.SettlementPrice, False)
        XMLUtil.SaveAttribute(oMessage, "HeldSettlementTime", Me.HeldSettlementTime, False)
        XMLUtil.SaveAttribute(oMessage, "HeldSettlement", Me.HeldSettlementPrice, False)
        XMLUtil.SaveAttribute(oMessage, "OpenInterestTime", Me.OpenInterestTime, False)
        XMLUtil.SaveAttribute(oMessage, "OpenInterest", Me.OpenInterest, False)
        XMLUtil.SaveAttribute(oMessage, "ClearedVolumeTime", Me.ClearedVolumeTime, False)
        XMLUtil.SaveAttribute(oMessage, "ClearedVolume", Me.ClearedVolume, False)
        XMLUtil.SaveAttribute(oMessage, "VWAPTime", Me.VWAPTime, False)
        XMLUtil.SaveAttribute(oMessage, "VWAPrice", Me.VWAPrice, False)
        XMLUtil.SaveAttribute(oMessage, "QuoteTime", Me.QuoteTime, False)
        XMLUtil.SaveAttribute(oMessage, "BidPrice", Me.BidPrice, False)
        XMLUtil.SaveAttribute(oMessage, "BidRealVolume", Me.BidRealVolume, False)
        XMLUtil.SaveAttribute(oMessage, "BidImpliedVolume", Me.BidImpliedVolume, False)
        XMLUtil.SaveAttribute(oMessage, "OfferPrice", Me.OfferPrice, False)
        XMLUtil.SaveAttribute(oMessage, "OfferRealVolume", Me.OfferRealVolume, False)
        XMLUtil.SaveAttribute(oMessage, "OfferImpliedVolume", Me.OfferImpliedVolume, False)
        XMLUtil.SaveAttribute(oMessage, "TPOStartTime", Me.TPOStartTime, False)
        XMLUtil.SaveAttribute(oMessage, "TPOPrice", Me.TPOPrice, False)
        XMLUtil.SaveAttribute(oMessage, "TPOVolume", Me.TPOVolume, False)
        XMLUtil.SaveAttribute(oMessage, "TPOVolumeAtBid", Me.TPOVolumeAtBid, False)
        XMLUtil.SaveAttribute(oMessage, "TPOVolumeAtOffer", Me.TPOVolumeAtOffer, False)
        XMLUtil.SaveAttribute(oMessage, "TPOIsOpening", Me.TPOIsOpening, False)
        XMLUtil.SaveAttribute(oMessage, "TPOIsClosing", Me.TPOIsClosing, False)
        XMLUtil.SaveAttribute(oMessage, "TradeTime", Me.TradeTime, False)
        XMLUtil.SaveAttribute(oMessage, "TradePrice", Me.TradePrice, False)
        XMLUtil.SaveAttribute(oMessage, "TradeVolume", Me.TradeVolume, False)
        XMLUtil.SaveAttribute(oMessage, "TotalTradedVolume", Me.TotalTradedVolume, False)
        XMLUtil.SaveAttribute(oMessage, "DueToSpread", Me.DueToSpread, False)
        XMLUtil.SaveAttribute(oMessage, "AtBidOrOffer", Me.AtBidOrOffer, False)
        XMLUtil.SaveAttribute(oMessage, "OrderVolumes", Me.OrderVolumes, False)
        XMLUtil.SaveAttribute(oMessage, "BarStartTime", Me.BarStartTime, False)
        XMLUtil.SaveAttribute(oMessage, "BarCloseTime", Me.BarCloseTime, False)
        XMLUtil.SaveAttribute(oMessage, "BarOpenPrice", Me.BarOpenPrice, False)
        XMLUtil.SaveAttribute(oMessage, "BarHighPrice", Me.BarHighPrice, False)
        XMLUtil.SaveAttribute(oMessage, "BarLowPrice", Me.BarLowPrice, False)
        XMLUtil.SaveAttribute(oMessage, "BarClosePrice", Me.BarClosePrice, False)
        XMLUtil.SaveAttribute(oMessage, "BarVolume", Me.BarVolume, False)
        XMLUtil.SaveAttribute(oMessage, "BarBidVolume", Me.BarBidVolume, False)
        XMLUtil.SaveAttribute(oMessage, "BarOfferVolume", Me.BarOfferVolume, False)
        XMLUtil.SaveAttribute(oMessage, "BarTradeCount", Me.BarTradeCount, False)
        XMLUtil.SaveAttribute(oMessage, "BarTradesAtBid", Me.BarTradesAtBid, False)
        XMLUtil.SaveAttribute(oMessage, "BarTradesAtOffer", Me.BarTradesAtOffer, False)
        XMLUtil.SaveAttribute(oMessage, "TickChangeStartTime", Me.TickChangeStartTime, False)
        XMLUtil.SaveAttribute(oMessage, "TickChangeCloseTime", Me.TickChangeCloseTime, False)
        XMLUtil.SaveAttribute(oMessage, "TickChangeVolume", Me.TickChangeVolume, False)
        XMLUtil.SaveAttribute(oMessage, "TickChangeBidVolume", Me.TickChangeBidVolume, False)
        XMLUtil.SaveAttribute(oMessage, "TickChangeOfferVolume", Me.TickChangeOfferVolume, False)
        XMLUtil.SaveAttribute(oMessage, "TickChangeTradeCount", Me.TickChangeTradeCount, False)
        XMLUtil.SaveAttribute(oMessage, "TickChangeTradesAtBid", Me.TickChangeTradesAtBid, False)
        XMLUtil.SaveAttribute(oMessage, "TickChangeTradesAtOffer", Me.TickChangeTradesAtOffer, False)
        XMLUtil.SaveAttribute(oMessage, "RFQTime", Me.RFQTime, False)
        XMLUtil.SaveAttribute(oMessage, "BuySell", Me.BuySell, False)
        XMLUtil.SaveAttribute(oMessage, "Volume", Me.Volume, False)
        ' Attribute order in the output follows the order of these calls, not the order of the
        ' field declarations above.
        XMLUtil.SaveAttribute(oMessage, "MinPriceIncrement", Me.MinPriceIncrement, False)
        XMLUtil.SaveAttribute(oMessage, "Decimals", Me.Decimals, False)
        XMLUtil.SaveAttribute(oMessage, "Numerator", Me.Numerator, False)
        XMLUtil.SaveAttribute(oMessage, "Denominator", Me.Denominator, False)
        XMLUtil.SaveAttribute(oMessage, "PriceCode", Me.PriceCode, False)
        XMLUtil.SaveAttribute(oMessage, "TickValue", Me.TickValue, False)
    End Sub ' AddMessageXML

End Class ' FIXChartData


''' <summary>
''' Pairs a time with a value and writes both, always in the order Time then ClearedVolume, under a
''' "ClearedVolume" element.
''' </summary>
Public Class FIXClearedVolume

    Public Time As String = ""
    Public ClearedVolume As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        ' The element name equals the second attribute's name, so readers get an element
        ' "ClearedVolume" with an attribute "ClearedVolume".
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "ClearedVolume", "")
        poRoot.AppendChild(oMessage)
        ' This class and the rest of the file omit the third SaveAttribute argument, unlike
        ' FIXChartData, which passes False for all but one field.
        XMLUtil.SaveAttribute(oMessage, "Time", Me.Time)
        XMLUtil.SaveAttribute(oMessage, "ClearedVolume", Me.ClearedVolume)
    End Sub ' AddMessageXML

End Class ' FIXClearedVolume


''' <summary>
''' Carries a flat list of string parameters that are written together as one element with one
''' attribute per field, in declaration order.
''' </summary>
Public Class FIXClearingPriceParameter

    Public BusinessDayType As String = ""
    Public ClearingPriceOffset As String = ""
    Public VegaMultiplier As String = ""
    Public AnnualTradingBusinessDays As String = ""
    Public TotalTradingBusinessDays As String = ""
    Public TradingBusinessDays As String = ""
    Public StandardVariance As String = ""
    Public RelatedClosePrice As String = ""
    Public RealisedVariance As String = ""
    Public InterestRate As String = ""
    Public DiscountFactor As String = ""
    Public ARMVM As String = ""
    Public OvernightInterestRate As String = ""
    Public Volatility As String = ""
    Public SettlPrice As String = ""
    Public CalculationMethod As String = ""
    Public AnnualCalendarDays As String = ""
    Public RemainingCalendarDays As String = ""
    Public CurrentPaymentParameter As String = ""
    Public AccruedPaymentParameter As String = ""
    Public RelatedIndexValue As String = ""
    Public CurrentCollectionParameter As String = ""
    Public AccruedCollectionParameter As String = ""
    Public CurrentAccruedInterestAmt As String = ""
    Public OvernightInterestRateName As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        ' Readers must match this element name exactly as it is spelled here; it is not taken from
        ' the class name.
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "ClearingPriceParamater", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "BusinessDayType", Me.BusinessDayType)
        XMLUtil.SaveAttribute(oMessage, "ClearingPriceOffset", Me.ClearingPriceOffset)
        XMLUtil.SaveAttribute(oMessage, "VegaMultiplier", Me.VegaMultiplier)
        XMLUtil.SaveAttribute(oMessage, "AnnualTradingBusinessDays", Me.AnnualTradingBusinessDays)
        XMLUtil.SaveAttribute(oMessage, "TotalTradingBusinessDays", Me.TotalTradingBusinessDays)
        XMLUtil.SaveAttribute(oMessage, "TradingBusinessDays", Me.TradingBusinessDays)
        XMLUtil.SaveAttribute(oMessage, "StandardVariance", Me.StandardVariance)
        XMLUtil.SaveAttribute(oMessage, "RelatedClosePrice", Me.RelatedClosePrice)
        XMLUtil.SaveAttribute(oMessage, "RealisedVariance", Me.RealisedVariance)
        XMLUtil.SaveAttribute(oMessage, "InterestRate", Me.InterestRate)
        XMLUtil.SaveAttribute(oMessage, "DiscountFactor", Me.DiscountFactor)
        XMLUtil.SaveAttribute(oMessage, "ARMVM", Me.ARMVM)
        XMLUtil.SaveAttribute(oMessage, "OvernightInterestRate", Me.OvernightInterestRate)
        XMLUtil.SaveAttribute(oMessage, "Volatility", Me.Volatility)
        XMLUtil.SaveAttribute(oMessage, "SettlPrice", Me.SettlPrice)
        XMLUtil.SaveAttribute(oMessage, "CalculationMethod", Me.CalculationMethod)
        XMLUtil.SaveAttribute(oMessage, "AnnualCalendarDays", Me.AnnualCalendarDays)
        XMLUtil.SaveAttribute(oMessage, "RemainingCalendarDays", Me.RemainingCalendarDays)
        XMLUtil.SaveAttribute(oMessage, "CurrentPaymentParameter", Me.CurrentPaymentParameter)
        XMLUtil.SaveAttribute(oMessage, "AccruedPaymentParameter", Me.AccruedPaymentParameter)
        XMLUtil.SaveAttribute(oMessage, "RelatedIndexValue", Me.RelatedIndexValue)
        XMLUtil.SaveAttribute(oMessage, "CurrentCollectionParameter", Me.CurrentCollectionParameter)
        XMLUtil.SaveAttribute(oMessage, "AccruedCollectionParameter", Me.AccruedCollectionParameter)
        XMLUtil.SaveAttribute(oMessage, "CurrentAccruedInterestAmt", Me.CurrentAccruedInterestAmt)
        XMLUtil.SaveAttribute(oMessage, "OvernightInterestRateName", Me.OvernightInterestRateName)
    End Sub ' AddMessageXML

End Class ' FIXClearingPriceParameter


''' <summary>
''' Writes one "Event" element whose three attributes keep the field names unchanged.
''' </summary>
Public Class FIXEvent

    Public EventType As String = ""
    Public EventDate As String = ""
    Public EventTime As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Event", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "EventType", Me.EventType)
        XMLUtil.SaveAttribute(oMessage, "EventDate", Me.EventDate)
        XMLUtil.SaveAttribute(oMessage, "EventTime", Me.EventTime)
    End Sub ' AddMessageXML

End Class ' FIXEvent


''' <summary>
''' Carries the settings of one feed as strings; the nine attributes are written in the same order
''' the fields are declared.
''' </summary>
Public Class FIXFeed

    Public MDFeedType As String = ""
    Public MDBookType As String = ""
    Public MarketDepth As String = ""
    Public MarketDepthTimeInterval As String = ""
    Public MDRecoveryTimeInterval As String = ""
    Public MDPrimaryFeedLineID As String = ""
    Public MDPrimaryFeedLineSubID As String = ""
    Public MDSecondaryFeedLineID As String = ""
    Public MDSecondaryFeedLineSubID As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Feed", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "MDFeedType", Me.MDFeedType)
        XMLUtil.SaveAttribute(oMessage, "MDBookType", Me.MDBookType)
        XMLUtil.SaveAttribute(oMessage, "MarketDepth", Me.MarketDepth)
        XMLUtil.SaveAttribute(oMessage, "MarketDepthTimeInterval", Me.MarketDepthTimeInterval)
        XMLUtil.SaveAttribute(oMessage, "MDRecoveryTimeInterval", Me.MDRecoveryTimeInterval)
        XMLUtil.SaveAttribute(oMessage, "MDPrimaryFeedLineID", Me.MDPrimaryFeedLineID)
        XMLUtil.SaveAttribute(oMessage, "MDPrimaryFeedLineSubID", Me.MDPrimaryFeedLineSubID)
        XMLUtil.SaveAttribute(oMessage, "MDSecondaryFeedLineID", Me.MDSecondaryFeedLineID)
        XMLUtil.SaveAttribute(oMessage, "MDSecondaryFeedLineSubID", Me.MDSecondaryFeedLineSubID)
    End Sub ' AddMessageXML

End Class ' FIXFeed


''' <summary>
''' Shares two field and attribute names with FIXFeed but writes a separate "FeedType" element, so
''' readers tell the two apart only by element name.
''' </summary>
Public Class FIXFeedType

    Public MDFeedType As String = ""
    Public MarketDepth As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "FeedType", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "MDFeedType", Me.MDFeedType)
        XMLUtil.SaveAttribute(oMessage, "MarketDepth", Me.MarketDepth)
    End Sub ' AddMessageXML

End Class ' FIXFeedType


''' <summary>
''' Writes one "Fill" element per instance; a caller with several fills creates one object per fill
''' and calls AddMessageXML on each with the same parent to get sibling elements.
''' </summary>
Public Class FIXFill

    Public FillExecID As String = ""
    Public FillPx As String = ""
    Public FillQty As String = ""
    Public FillLiquidityInd As String = ""
    Public FillMatchID As String = ""
    Public FillYieldType As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Fill", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "FillExecID", Me.FillExecID)
        XMLUtil.SaveAttribute(oMessage, "FillPx", Me.FillPx)
        XMLUtil.SaveAttribute(oMessage, "FillQty", Me.FillQty)
        XMLUtil.SaveAttribute(oMessage, "FillLiquidityInd", Me.FillLiquidityInd)
        XMLUtil.SaveAttribute(oMessage, "FillMatchID", Me.FillMatchID)
        XMLUtil.SaveAttribute(oMessage, "FillYieldType", Me.FillYieldType)
    End Sub ' AddMessageXML

End Class ' FIXFill


''' <summary>
''' Writes one "FlexRule" element with two attributes named after its fields.
''' </summary>
Public Class FIXFlexRule

    Public FlexProductEligibilityComplex As String = ""
    Public FlexProductEligibilityIndicator As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode
        ' Declaring and assigning on separate lines gives the same result as the single-line form
        ' used by the other classes.
        oMessage = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "FlexRule", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "FlexProductEligibilityComplex", Me.FlexProductEligibilityComplex)
        XMLUtil.SaveAttribute(oMessage, "FlexProductEligibilityIndicator", Me.FlexProductEligibilityIndicator)
    End Sub ' AddMessageXML

End Class ' FIXFlexRule


''' <summary>
''' Pairs a time with a value under a "HeldSettlement" element; the attribute names match
''' FIXClearedVolume's pattern of Time first, then the value.
''' </summary>
Public Class FIXHeldSettlement

    Public Time As String = ""
    Public HeldSettlement As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "HeldSettlement", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "Time", Me.Time)
        XMLUtil.SaveAttribute(oMessage, "HeldSettlement", Me.HeldSettlement)
    End Sub ' AddMessageXML

End Class ' FIXHeldSettlement


''' <summary>
''' Writes one "HHIInterval" element whose two attributes keep the field names unchanged.
''' </summary>
Public Class FIXHHIInterval

    Public HHIIndicator As String = ""
    Public HHIIntervalEnd As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "HHIInterval", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "HHIIndicator", Me.HHIIndicator)
        XMLUtil.SaveAttribute(oMessage, "HHIIntervalEnd", Me.HHIIntervalEnd)
    End Sub ' AddMessageXML

End Class ' FIXHHIInterval


''' <summary>
''' Writes one "Hop" element; several instances appended to one parent keep the order in which
''' AddMessageXML is called.
''' </summary>
Public Class FIXHop

    Public HopCompID As String = ""
    Public HopSendingTime As String = ""
    Public HopRefID As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Hop", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "HopCompID", Me.HopCompID)
        XMLUtil.SaveAttribute(oMessage, "HopSendingTime", Me.HopSendingTime)
        XMLUtil.SaveAttribute(oMessage, "HopRefID", Me.HopRefID)
    End Sub ' AddMessageXML

End Class ' FIXHop


''' <summary>
''' The only class here with constructors, so its one value can be supplied at creation instead of
''' by assigning the field.
''' </summary>
Public Class FIXInquiryQualifier

    Public CollInquiryQualifier As String = ""

    ''' <summary>
    ''' Assigns the same empty string the field initializer already gives, so both constructors
    ''' leave the field set.
    ''' </summary>
    Public Sub New()
        Me.CollInquiryQualifier = ""
    End Sub

    ''' <summary>
    ''' Stores the given value as is; passing Nothing leaves the field Nothing, which then reaches
    ''' SaveAttribute unchanged.
    ''' </summary>
    Public Sub New(ByVal psCollInquiryQualifier As String)
        Me.CollInquiryQualifier = psCollInquiryQualifier
    End Sub

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "InquiryQualifier", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "CollInquiryQualifier", Me.CollInquiryQualifier)
    End Sub ' AddMessageXML

End Class ' FIXInquiryQualifier


''' <summary>
''' Writes a type and value pair as one "InstAttrib" element; repeated attributes need one instance
''' and one call each.
''' </summary>
Public Class FIXInstAttrib

    Public InstAttribType As String = ""
    Public InstAttribValue As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "InstAttrib", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "InstAttribType", Me.InstAttribType)
        XMLUtil.SaveAttribute(oMessage, "InstAttribValue", Me.InstAttribValue)
    End Sub ' AddMessageXML

End Class ' FIXInstAttrib


''' <summary>
''' Writes one "InstrumentLeg" element with four attributes.
''' </summary>
Public Class FIXInstrumentLeg


    ''' <summary>
    ''' Unlike the fields of every other class here, these four have no initializer, so an unset
    ''' field is Nothing rather than an empty string when AddMessageXML passes it to SaveAttribute.
    ''' </summary>
    Public PromptType As String
    Public MaturityRollingPrompt As String
    Public MaturityDate As String
    Public MaturityAveragePrompt As String


    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "InstrumentLeg", "")
        poRoot.AppendChild(oMessage)

        XMLUtil.SaveAttribute(oMessage, "PromptType", Me.PromptType)
        XMLUtil.SaveAttribute(oMessage, "MaturityRollingPrompt", Me.MaturityRollingPrompt)
        XMLUtil.SaveAttribute(oMessage, "MaturityDate", Me.MaturityDate)
        XMLUtil.SaveAttribute(oMessage, "MaturityAveragePrompt", Me.MaturityAveragePrompt)
    End Sub ' AddMessageXML

End Class ' FIXInstrumentLeg


''' <summary>
''' Writes one "InstrumentParty" element whose four attributes keep the field names unchanged.
''' </summary>
Public Class FIXInstrumentParty

    Public InstrumentPartyID As String = ""
    Public InstrumentPartyIDSource As String = ""
    Public InstrumentPartyRole As String = ""
    Public InstrumentPartyRoleQualifier As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "InstrumentParty", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "InstrumentPartyID", Me.InstrumentPartyID)
        XMLUtil.SaveAttribute(oMessage, "InstrumentPartyIDSource", Me.InstrumentPartyIDSource)
        XMLUtil.SaveAttribute(oMessage, "InstrumentPartyRole", Me.InstrumentPartyRole)
        XMLUtil.SaveAttribute(oMessage, "InstrumentPartyRoleQualifier", Me.InstrumentPartyRoleQualifier)
    End Sub ' AddMessageXML

End Class ' FIXInstrumentParty


''' <summary>
''' Writes one "InstrumentScope" element with six attributes in declaration order.
''' </summary>
Public Class FIXInstrumentScope

    Public InstrumentScopeOperator As String = ""
    Public InstrumentScopeSecurityType As String = ""
    Public InstrumentScopeSecuritySubType As String = ""
    Public InstrumentScopeSecurityID As String = ""
    Public InstrumentScopeSecurityIDSource As String = ""
    ''' <summary>
    ''' The one field without the InstrumentScope prefix; its attribute is written as
    ''' "OrderSizeLimit".
    ''' </summary>
    Public OrderSizeLimit As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oMessage As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "InstrumentScope", "")
        poRoot.AppendChild(oMessage)
        XMLUtil.SaveAttribute(oMessage, "InstrumentScopeOperator", Me.InstrumentScopeOperator)
        XMLUtil.SaveAttribute(oMessage, "InstrumentScopeSecurityType", Me.InstrumentScopeSecurityType)
        XMLUtil.SaveAttribute(oMessage, "InstrumentScopeSecuritySubType", Me.InstrumentScopeSecuritySubType)
        XMLUtil.SaveAttribute(oMessage, "InstrumentScopeSecurityID", Me.InstrumentScopeSecurityID)
        XMLUtil.SaveAttribute(oMessage, "InstrumentScopeSecurityIDSource", Me.InstrumentScopeSecurityIDSource)
        XMLUtil.SaveAttribute(oMessage, "OrderSizeLimit", Me.OrderSizeLimit)
    End Sub ' AddMessageXML

End Class ' FIXInstrumentScope
