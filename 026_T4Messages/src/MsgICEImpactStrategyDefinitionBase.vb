' Abstract base for strategy definition response messages. It holds the strategy's market header,
' its legs, hedge legs, block details and dynamic fields, and renders them as XML. Derived classes
' must supply ContractType. InitMessageData prepares the strings and collections that
' BuildMessageXML uses without checking for Nothing. The XML is one element named after the
' message type, holding the header attributes, then one StrategyLeg element per leg, one
' HedgeDefinition element per hedge, a BlockDetails container, and whatever DynamicFields adds.
Imports System.Xml

Public MustInherit Class MsgICEImpactStrategyDefinitionBase
    Inherits MsgICEImpactResponseMessageBase

    ''' <summary>
    ''' One leg of the strategy: the leg market, its underlying, its ratio and side, plus separate
    ''' fractions for the quantity ratio and the price ratio.
    ''' </summary>
    Public Class StrategyLeg
        Public LegMarketID As Integer
        Public LegUnderlyingMarketID As Integer
        Public LegRatio As Short
        Public LegSide As String = ""
        Public LegStrategyCode As Short
        Public LegRatioQtyNumerator As Integer
        Public LegRatioQtyDenominator As Integer
        Public LegRatioPriceNumerator As Integer
        Public LegRatioPriceDenominator As Integer

        ''' <summary>
        ''' Shared and read-only, so every leg sees the same value and it cannot be changed at run
        ''' time.
        ''' </summary>
        Public Shared ReadOnly LegBodyLen As Byte = 30
    End Class

    ''' <summary>
    ''' One hedge attached to the strategy. Its string fields start empty, so a freshly created
    ''' instance gives empty text rather than Nothing to the XML attributes.
    ''' </summary>
    Public Class HedgeDefinition
        Public HedgeMarketID As Integer
        Public HedgeSecurityType As String = ""
        Public HedgeSide As String = ""
        Public HedgePrice As Long
        Public HedgePriceDenominator As String = ""
        Public HedgeDelta As Integer
        Public HedgeStrategyCode As Short

        Public Shared ReadOnly HedgeBodyLen As Byte = 24
    End Class

    Public MarketID As Integer
    Public UnderlyingMarketID As Integer
    Public ContractSymbol As String
    Public ContractSymbolExtra As String

    Public TradingStatus As String
    Public OrderPriceDenominator As String
    Public IncrementPrice As Integer
    Public IncrementQty As Integer
    Public MinQty As Integer
    Public Legs As List(Of StrategyLeg)
    Public HedgeLegs As List(Of HedgeDefinition)
    Public SecuritySubType As Short
    Public GTAllowed As String
    Public ReservedField As Integer
    Public MiFIDRegulatedMarket As String
    Public MarketDesc As String
    Public MaturityYear As Short
    Public MaturityMonth As Short
    Public MaturityDay As Short
    Public DealPriceDenominator As String
    Public UnitQuantity As Integer
    Public NumDecimalsOptionsPrice As String
    Public AllowOptions As String
    Public ClearedAlias As String
    Public AllowsImplied As String
    Public MinPrice As Long
    Public MaxPrice As Long
    Public ProductName As String
    Public HubAlias As String
    Public StripName As String
    Public IsTradable As String
    Public SettlePriceDenominator As String
    Public MICCode As String
    Public UnitQtyDenominator As String
    Public HedgeOnly As String
    Public ExchangeSilo As String
    Public OffExchangeIncrementQtyDenominator As String
    Public OffExchangeIncrementQty As Integer
    Public OffExchangeIncrementPrice As Integer
    Public OffExchangeIncrementOptionsPrice As Integer
    Public ProductID As Integer
    Public HubID As Integer
    Public StripID As Integer
    Public UnderlyingISIN As String
    Public LegDealSupressed As String
    Public TestMarketIndicator As String
    Public BlockDetails As List(Of IceBlockDetail)
    Public DynamicFields As ICEProductDefinitionDynamicFields
    Public MarketTypeID As Short

    ''' <summary>
    ''' Each concrete strategy definition reports its contract type through this property.
    ''' </summary>
    Public MustOverride ReadOnly Property ContractType As ContractType

    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory)
    End Sub

    ''' <summary>
    ''' Passes the version and raw bytes on to the response base, together with the message type and
    ''' category chosen by the derived class.
    ''' </summary>
    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piMessageVersion As Short, pbData As Byte())
        MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' The base initialisation runs first, so the response fields are set before the strategy
        ' fields are reset.
        MyBase.InitMessageData()

        ' BuildMessageXML calls ToString on these four strings, so starting them as empty strings
        ' keeps that call from failing on Nothing.
        Me.ContractSymbol = ""
        Me.ContractSymbolExtra = ""
        Me.TradingStatus = ""
        Me.OrderPriceDenominator = ""
        ' The three lists and DynamicFields are created here because BuildMessageXML loops over or
        ' calls into each of them without checking for Nothing.
        Me.Legs = New List(Of StrategyLeg)
        Me.HedgeLegs = New List(Of HedgeDefinition)
        Me.BlockDetails = New List(Of IceBlockDetail)
        Me.DynamicFields = New ICEProductDefinitionDynamicFields()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As XmlDocument = New XmlDocument()
        Dim loBaseNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXmlDoc.AppendChild(loBaseNode)

        ' RequestSeqID, RequestMarketType and NumOfMarkets come from the response base. Only the
        ' header values listed here are written, so fields such as ProductName or MaturityYear do
        ' not appear in the XML.
        XMLUtil.SaveAttribute(loBaseNode, "RequestSeqID", Me.RequestSeqID.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "RequestMarketType", Me.RequestMarketType.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "NumOfMarkets", Me.NumOfMarkets.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "MarketID", Me.MarketID.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingMarketID", Me.UnderlyingMarketID.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "ContractSymbol", Me.ContractSymbol.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "ContractSymbolExtra", Me.ContractSymbolExtra.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "TradingStatus", Me.TradingStatus.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "OrderPriceDenominator", Me.OrderPriceDenominator.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "IncrementPrice", Me.IncrementPrice.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "IncrementQty", Me.IncrementQty.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "MinQty", Me.MinQty.ToString())
        XMLUtil.SaveAttribute(loBaseNode, "SecuritySubType", Me.SecuritySubType)
        XMLUtil.SaveAttribute(loBaseNode, "TestMarketIndicator", Me.TestMarketIndicator)
        XMLUtil.SaveAttribute(loBaseNode, "LegDealSupressed", Me.LegDealSupressed)
        XMLUtil.SaveAttribute(loBaseNode, "MarketTypeID", Me.MarketTypeID)

        ' Each leg becomes a StrategyLeg element placed directly under the base node. It carries
        ' only the market id, the underlying id, the ratio and the side; the ratio fractions and
        ' the strategy code are not written.
        For Each loEach As StrategyLeg In Me.Legs
            Dim loLegNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, "StrategyLeg", "")
            loBaseNode.AppendChild(loLegNode)

            XMLUtil.SaveAttribute(loLegNode, "LegMarketID", loEach.LegMarketID)
            XMLUtil.SaveAttribute(loLegNode, "LegUnderlyingMarketID", loEach.LegUnderlyingMarketID)
            XMLUtil.SaveAttribute(loLegNode, "LegRatio", loEach.LegRatio)
            XMLUtil.SaveAttribute(loLegNode, "LegSide", loEach.LegSide)
        Next


        ' Hedge elements follow the leg elements as siblings under the base node.
        ' HedgeStrategyCode is not included.
        For Each loEach As HedgeDefinition In Me.HedgeLegs
            Dim loLegNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, "HedgeDefinition", "")
            loBaseNode.AppendChild(loLegNode)

            XMLUtil.SaveAttribute(loLegNode, "HedgeMarketID", loEach.HedgeMarketID)
            XMLUtil.SaveAttribute(loLegNode, "HedgeSecurityType", loEach.HedgeSecurityType)
            XMLUtil.SaveAttribute(loLegNode, "HedgeSide", loEach.HedgeSide)
            XMLUtil.SaveAttribute(loLegNode, "HedgePrice", loEach.HedgePrice)
            XMLUtil.SaveAttribute(loLegNode, "HedgePriceDenominator", loEach.HedgePriceDenominator)
            XMLUtil.SaveAttribute(loLegNode, "HedgeDelta", loEach.HedgeDelta)
        Next

        ' Unlike the legs, block details sit inside a BlockDetails container, and that container
        ' is added even when the list is empty, which gives an empty element.
        Dim loBlockDetailsNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, "BlockDetails", "")
        loBaseNode.AppendChild(loBlockDetailsNode)

        For Each loBlockDetail As IceBlockDetail In Me.BlockDetails
            Dim loLegNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, "BlockDetail", "")
            loBlockDetailsNode.AppendChild(loLegNode)

            XMLUtil.SaveAttribute(loLegNode, "BlockType", loBlockDetail.BlockType)
            XMLUtil.SaveAttribute(loLegNode, "TradeType", loBlockDetail.TradeType)
            XMLUtil.SaveAttribute(loLegNode, "MinQty", loBlockDetail.MinQty)
        Next

        ' DynamicFields adds its own content to the base node last, after all the fixed attributes
        ' and child elements.
        Me.DynamicFields.AddMessageXML(loBaseNode)

        Return loBaseNode.OuterXml

    End Function
End Class
