' Defines holders for FIX message sub-records, each keeping its values as strings and writing
' itself as one XML element. A caller fills the public fields, then passes AddMessageXML a parent
' node that belongs to an XmlDocument. The method creates an element through that node's owner
' document, appends it as the parent's last child, and stores each field as an attribute through
' XMLUtil.SaveAttribute. FIXQuoteSet is the one nesting case: after its own attributes, it lets
' each FIXQuoteEntry in its list append a child element beneath the set's element. No class keeps
' state beyond its fields, so an object can be written many times, and each call adds another
' element.
Option Explicit On
Option Strict On

''' <summary>
''' Holds a time and an open-interest value as text, with no parsing or validation; both start as
''' empty strings.
''' </summary>
Public Class FIXOpenInterest
  Public Time As String = ""
  Public OpenInterest As String = ""

  ''' <summary>
  ''' poRoot must be a node inside a document: an XmlDocument's own OwnerDocument is Nothing, so
  ''' passing the document itself fails with a NullReferenceException. Calling twice appends two
  ''' sibling OpenInterest elements, since nothing checks for an existing one.
  ''' </summary>
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    ' The empty namespace URI puts the element in no namespace, even when the parent has a default
    ' namespace.
    Dim oNode As System.Xml.XmlNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "OpenInterest", "")
    ' The element is attached before SaveAttribute sees it, and sibling order under poRoot follows
    ' the order of the AddMessageXML calls.
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "Time", Time)
    XMLUtil.SaveAttribute(oNode, "OpenInterest", OpenInterest)
  End Sub
End Class

''' <summary>
''' Pairs an attribute type with its value. The empty constructor leaves both as empty strings to be
''' assigned later, and the other sets both at once.
''' </summary>
Public Class FIXOrderAttribute
  Public OrderAttributeType As String = ""
  Public OrderAttributeValue As String = ""

  Public Sub New()
  End Sub

  Public Sub New(ByVal psOrderAttributeType As String, ByVal psOrderAttributeValue As String)
    OrderAttributeType = psOrderAttributeType
    OrderAttributeValue = psOrderAttributeValue
  End Sub

  ''' <summary>
  ''' Both attributes of the OrderAttribute element use SaveAttribute's two-argument form.
  ''' </summary>
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "OrderAttribute", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "OrderAttributeType", OrderAttributeType)
    XMLUtil.SaveAttribute(oNode, "OrderAttributeValue", OrderAttributeValue)
  End Sub
End Class

''' <summary>
''' Identifies one party. AccountCode is set by no constructor and must be assigned through its
''' field.
''' </summary>
Public Class FIXParty
  Public PartyID As String = ""
  Public PartyIDSource As String = ""
  Public PartyRole As String = ""
  Public PartyRoleQualifier As String = ""
  Public AccountCode As String = ""

  Public Sub New()
  End Sub

  ''' <summary>
  ''' The overloads fill progressively more fields, and any field a constructor does not take stays
  ''' an empty string; for example, New("X", "3") leaves PartyIDSource, PartyRoleQualifier and
  ''' AccountCode empty.
  ''' </summary>
  Public Sub New(ByVal psPartyID As String, ByVal psPartyRole As String)
    PartyID = psPartyID
    PartyRole = psPartyRole
  End Sub

  Public Sub New(ByVal psPartyID As String, ByVal psPartyIDSource As String, ByVal psPartyRole As String)
    PartyID = psPartyID
    PartyIDSource = psPartyIDSource
    PartyRole = psPartyRole
  End Sub

  Public Sub New(ByVal psPartyID As String, ByVal psPartyIDSource As String, ByVal psPartyRole As String, ByVal psPartyRoleQualifier As String)
    PartyID = psPartyID
    PartyIDSource = psPartyIDSource
    PartyRole = psPartyRole
    PartyRoleQualifier = psPartyRoleQualifier
  End Sub


  ''' <summary>
  ''' PartyIDSource is the only attribute of this element written with an explicit False argument,
  ''' while the other four use the two-argument form, so a change to either form of SaveAttribute
  ''' affects them differently.
  ''' </summary>
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Party", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "PartyID", PartyID)
    XMLUtil.SaveAttribute(oNode, "PartyIDSource", PartyIDSource, False)
    XMLUtil.SaveAttribute(oNode, "PartyRole", PartyRole)
    XMLUtil.SaveAttribute(oNode, "PartyRoleQualifier", PartyRoleQualifier)
    XMLUtil.SaveAttribute(oNode, "AccountCode", AccountCode)
  End Sub
End Class

''' <summary>
''' Holds one price range rule's bounds and values as unparsed strings; nothing here checks that
''' StartPriceRange lies below EndPriceRange.
''' </summary>
Public Class FIXPriceRangeRule
  Public PriceRangeRuleID As String = ""
  Public PriceRangeProductComplex As String = ""
  Public StartPriceRange As String = ""
  Public EndPriceRange As String = ""
  Public PriceRangeValue As String = ""
  Public PriceRangePercentage As String = ""

  ''' <summary>
  ''' All six attributes use the two-argument form and are written in declaration order.
  ''' </summary>
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "PriceRangeRule", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "PriceRangeRuleID", PriceRangeRuleID)
    XMLUtil.SaveAttribute(oNode, "PriceRangeProductComplex", PriceRangeProductComplex)
    XMLUtil.SaveAttribute(oNode, "StartPriceRange", StartPriceRange)
    XMLUtil.SaveAttribute(oNode, "EndPriceRange", EndPriceRange)
    XMLUtil.SaveAttribute(oNode, "PriceRangeValue", PriceRangeValue)
    XMLUtil.SaveAttribute(oNode, "PriceRangePercentage", PriceRangePercentage)
  End Sub
End Class

''' <summary>
''' Holds a timed snapshot of bid and offer ticks and volumes, keeping real and implied volume
''' apart.
''' </summary>
Public Class FIXQuote
  Public Time As String = ""
  Public BidTicks As String = ""
  Public BidRealVolume As String = ""
  Public BidImpliedVolume As String = ""
  Public OfferTicks As String = ""
  Public OfferRealVolume As String = ""
  Public OfferImpliedVolume As String = ""

  ''' <summary>
  ''' Only Time uses the two-argument form; all six tick and volume attributes pass False.
  ''' </summary>
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Quote", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "Time", Time)
    XMLUtil.SaveAttribute(oNode, "BidTicks", BidTicks, False)
    XMLUtil.SaveAttribute(oNode, "BidRealVolume", BidRealVolume, False)
    XMLUtil.SaveAttribute(oNode, "BidImpliedVolume", BidImpliedVolume, False)
    XMLUtil.SaveAttribute(oNode, "OfferTicks", OfferTicks, False)
    XMLUtil.SaveAttribute(oNode, "OfferRealVolume", OfferRealVolume, False)
    XMLUtil.SaveAttribute(oNode, "OfferImpliedVolume", OfferImpliedVolume, False)
  End Sub
End Class

''' <summary>
''' One quote entry, with identity, bid and offer prices, sizes, status and rejection data.
''' FIXQuoteSet.AddMessageXML writes it as a child of a QuoteSet element, but it can be written
''' under any node.
''' </summary>
Public Class FIXQuoteEntry
  Public QuoteEntryID As String = ""
  Public Symbol As String = ""
  Public SecurityDesc As String = ""
  Public SecurityType As String = ""
  Public SecurityID As String = ""
  Public SecurityIDSource As String = ""
  Public QuoteEntryRejectReason As String = ""
  Public BidPx As String = ""
  Public OfferPx As String = ""
  Public BidSize As String = ""
  Public OfferSize As String = ""
  Public BidCxlSize As String = ""
  Public OfferCxlSize As String = ""
  Public QuoteEntryStatus As String = ""
  Public QuoteEntryRejectReasonText As String = ""
  Public TransactTime As String = ""
  Public BidQuoteID As String = ""
  Public OfferQuoteID As String = ""
  Public EMM As String = ""
  Public BidErrorCode As String = ""
  Public OfferErrorCode As String = ""
  Public BuyRevisionIndicator As String = ""
  Public SellRevisionIndicator As String = ""

  ''' <summary>
  ''' SecurityID is the only attribute here in the two-argument form; the other twenty-two pass
  ''' False.
  ''' </summary>
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "QuoteEntry", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "QuoteEntryID", QuoteEntryID, False)
    XMLUtil.SaveAttribute(oNode, "Symbol", Symbol, False)
    XMLUtil.SaveAttribute(oNode, "SecurityDesc", SecurityDesc, False)
    XMLUtil.SaveAttribute(oNode, "SecurityType", SecurityType, False)
    XMLUtil.SaveAttribute(oNode, "SecurityID", SecurityID)
    XMLUtil.SaveAttribute(oNode, "SecurityIDSource", SecurityIDSource, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEntryRejectReason", QuoteEntryRejectReason, False)
    XMLUtil.SaveAttribute(oNode, "BidPx", BidPx, False)
    XMLUtil.SaveAttribute(oNode, "OfferPx", OfferPx, False)
    XMLUtil.SaveAttribute(oNode, "BidSize", BidSize, False)
    XMLUtil.SaveAttribute(oNode, "OfferSize", OfferSize, False)
    XMLUtil.SaveAttribute(oNode, "BidCxlSize", BidCxlSize, False)
    XMLUtil.SaveAttribute(oNode, "OfferCxlSize", OfferCxlSize, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEntryStatus", QuoteEntryStatus, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEntryRejectReasonText", QuoteEntryRejectReasonText, False)
    XMLUtil.SaveAttribute(oNode, "TransactTime", TransactTime, False)
    XMLUtil.SaveAttribute(oNode, "BidQuoteID", BidQuoteID, False)
    XMLUtil.SaveAttribute(oNode, "OfferQuoteID", OfferQuoteID, False)
    XMLUtil.SaveAttribute(oNode, "EMM", EMM, False)
    XMLUtil.SaveAttribute(oNode, "BidErrorCode", BidErrorCode, False)
    XMLUtil.SaveAttribute(oNode, "OfferErrorCode", OfferErrorCode, False)
    XMLUtil.SaveAttribute(oNode, "BuyRevisionIndicator", BuyRevisionIndicator, False)
    XMLUtil.SaveAttribute(oNode, "SellRevisionIndicator", SellRevisionIndicator, False)
  End Sub
End Class

''' <summary>
''' Records one event on a quote with its price, quantity, type, side, liquidity indicator and
''' related ids.
''' </summary>
Public Class FIXQuoteEvent
  Public SecurityID As String = ""
  Public QuoteEventPx As String = ""
  Public QuoteMsgID As String = ""
  Public QuoteEventMatchID As String = ""
  Public QuoteEventExecID As String = ""
  Public QuoteEventQty As String = ""
  Public QuoteEventType As String = ""
  Public QuoteEventSide As String = ""
  Public QuoteEventLiquidityInd As String = ""

  ''' <summary>
  ''' Every attribute of this element passes False to SaveAttribute.
  ''' </summary>
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "QuoteEvent", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "SecurityID", SecurityID, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEventPx", QuoteEventPx, False)
    XMLUtil.SaveAttribute(oNode, "QuoteMsgID", QuoteMsgID, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEventMatchID", QuoteEventMatchID, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEventExecID", QuoteEventExecID, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEventQty", QuoteEventQty, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEventType", QuoteEventType, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEventSide", QuoteEventSide, False)
    XMLUtil.SaveAttribute(oNode, "QuoteEventLiquidityInd", QuoteEventLiquidityInd, False)
  End Sub
End Class

''' <summary>
''' Groups quote entries under one set id and underlying instrument.
''' </summary>
Public Class FIXQuoteSet
  Public QuoteSetID As String = ""
  ''' <summary>
  ''' TotQuoteEntries is stored text, not derived from QuoteEntries, so it can disagree with the
  ''' list; for example, "5" may be written alongside three QuoteEntry children.
  ''' </summary>
  Public TotQuoteEntries As String = ""
  Public UnderlyingSymbol As String = ""
  Public UnderlyingSecurityID As String = ""
  ''' <summary>
  ''' Starts as an empty list, so a set with no entries added writes a QuoteSet element with no
  ''' children.
  ''' </summary>
  Public QuoteEntries As New MsgFIXRoot.GroupList(Of FIXQuoteEntry)

  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "QuoteSet", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "QuoteSetID", QuoteSetID)
    XMLUtil.SaveAttribute(oNode, "TotQuoteEntries", TotQuoteEntries, False)
    XMLUtil.SaveAttribute(oNode, "UnderlyingSymbol", UnderlyingSymbol, False)
    XMLUtil.SaveAttribute(oNode, "UnderlyingSecurityID", UnderlyingSecurityID, False)
    ' Entries are written after the set's own attributes and under oNode rather than poRoot,
    ' giving QuoteSet/QuoteEntry nesting in the list's enumeration order.
    For Each entry As FIXQuoteEntry In QuoteEntries
      entry.AddMessageXML(oNode)
    Next
  End Sub
End Class

''' <summary>
''' Holds minimum bid and offer sizes and a fast-market indicator, all as text.
''' </summary>
Public Class FIXQuoteSizeRule
  Public MinBidSize As String = ""
  Public MinOfferSize As String = ""
  Public FastMarketIndicator As String = ""

  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "QuoteSizeRule", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "MinBidSize", MinBidSize)
    XMLUtil.SaveAttribute(oNode, "MinOfferSize", MinOfferSize)
    XMLUtil.SaveAttribute(oNode, "FastMarketIndicator", FastMarketIndicator)
  End Sub
End Class

''' <summary>
''' Holds a regulatory trade identifier, its type and a leg reference, written together as one
''' element.
''' </summary>
Public Class FIXRegulatoryTradeID
  Public RegulatoryTradeID As String = ""
  Public RegulatoryTradeIDType As String = ""
  Public RegulatoryLegRefID As String = ""

  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "RegulatoryTradeID", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "RegulatoryTradeID", RegulatoryTradeID)
    XMLUtil.SaveAttribute(oNode, "RegulatoryTradeIDType", RegulatoryTradeIDType)
    XMLUtil.SaveAttribute(oNode, "RegulatoryLegRefID", RegulatoryLegRefID)
  End Sub
End Class

''' <summary>
''' Refers to another market segment through its id, the relationship to it, and a one-product-strip
''' value.
''' </summary>
Public Class FIXRelatedMarketSegment
  Public RelatedMarketSegmentID As String = ""
  Public MarketSegmentRelationship As String = ""
  Public AllowOneProductStrip As String = ""
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "RelatedMarketSegment", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "RelatedMarketSegmentID", RelatedMarketSegmentID)
    XMLUtil.SaveAttribute(oNode, "MarketSegmentRelationship", MarketSegmentRelationship)
    XMLUtil.SaveAttribute(oNode, "AllowOneProductStrip", AllowOneProductStrip)
  End Sub
End Class

''' <summary>
''' Records a request's time, side and volume; only Volume passes False to SaveAttribute.
''' </summary>
Public Class FIXRFQ
  Public Time As String = ""
  Public BuySell As String = ""
  Public Volume As String = ""

  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "RFQ", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "Time", Time)
    XMLUtil.SaveAttribute(oNode, "BuySell", BuySell)
    XMLUtil.SaveAttribute(oNode, "Volume", Volume, False)
  End Sub
End Class

''' <summary>
''' An alternative security identifier paired with its source.
''' </summary>
Public Class FIXSecurityAltID
  Public SecurityAltID As String = ""
  Public SecurityAltIDSource As String = ""

  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "SecurityAltID", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "SecurityAltID", SecurityAltID)
    XMLUtil.SaveAttribute(oNode, "SecurityAltIDSource", SecurityAltIDSource)
  End Sub
End Class

''' <summary>
''' These fields have no initializer, so they start as Nothing rather than an empty string, and
''' SaveAttribute receives Nothing for any field left unset.
''' </summary>
Public Class FIXSecurityClassification
  Public Reason As String
  Public Value As String

  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    ' The element name keeps the FIX prefix, unlike every other element in this file, so readers
    ' of the XML must look for FIXSecurityClassification.
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "FIXSecurityClassification", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "Reason", Reason)
    XMLUtil.SaveAttribute(oNode, "Value", Value)
  End Sub
End Class

''' <summary>
''' Pairs a time with a settlement value, both as text.
''' </summary>
Public Class FIXSettlement
  Public Time As String = ""
  Public Settlement As String = ""

  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Settlement", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "Time", Time)
    XMLUtil.SaveAttribute(oNode, "Settlement", Settlement)
  End Sub
End Class

''' <summary>
''' Holds one side's order-entry details. All eleven fields are written, each in the two-argument
''' form and in declaration order.
''' </summary>
Public Class FIXSide
  Public InputSource As String = ""
  Public Side As String = ""
  Public ClearingInstruction As String = ""
  Public Text As String = ""
  Public Account As String = ""
  Public AccountCode As String = ""
  Public LPRole As String = ""
  Public TechnicalOrdType As String = ""
  Public PostingAction As String = ""
  Public LongClientID As String = ""
  Public OrderCapacity As String = ""


  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Side", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "InputSource", InputSource)
    XMLUtil.SaveAttribute(oNode, "Side", Side)
    XMLUtil.SaveAttribute(oNode, "ClearingInstruction", ClearingInstruction)
    XMLUtil.SaveAttribute(oNode, "Text", Text)
    XMLUtil.SaveAttribute(oNode, "Account", Account)
    XMLUtil.SaveAttribute(oNode, "AccountCode", AccountCode)
    XMLUtil.SaveAttribute(oNode, "LPRole", LPRole)
    XMLUtil.SaveAttribute(oNode, "TechnicalOrdType", TechnicalOrdType)
    XMLUtil.SaveAttribute(oNode, "PostingAction", PostingAction)
    XMLUtil.SaveAttribute(oNode, "LongClientID", LongClientID)
    XMLUtil.SaveAttribute(oNode, "OrderCapacity", OrderCapacity)
  End Sub
End Class

''' <summary>
''' As in FIXSecurityClassification, both fields start as Nothing because they have no initializer.
''' </summary>
Public Class FIXStrike
  Public StrikeLowLimit As String
  Public StrikeGradation As String

  ''' <summary>
  ''' Writes a Strike element carrying the low limit and gradation as attributes.
  ''' </summary>
  Public Sub AddMessageXML(poRoot As System.Xml.XmlNode)
    Dim oNode As System.Xml.XmlNode
    oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Strike", "")
    poRoot.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "StrikeLowLimit", StrikeLowLimit)
    XMLUtil.SaveAttribute(oNode, "StrikeGradation", StrikeGradation)
  End Sub
End Class
