''' <summary>
''' Holds one contract's standing data as plain strings and converts it to and from a tag/value form
''' and an XML form. InitMessageData resets every field to sEmptyField and creates empty lists.
''' ParseTag then fills fields one incoming name/value pair at a time, matching on the tag name.
''' BuildMessageBytes writes the same fields back out as tags in a fixed order after the base
''' content and encodes the text as ASCII. BuildMessageXML renders them as attributes on a single
''' element. The strategy codes travel as a count tag followed by one tag per code, and both lists
''' must exist before parsing or building.
''' </summary>
Public Class MsgOptiqMDGContractStandingData
    Inherits MsgOptiqMDGApplicationBase

    ''' <summary>
    ''' Creates a message of this type in the Depth category with no incoming payload, for filling
    ''' in fields by hand before building output.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OptiqMDGContractStandingData, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Creates a message from received bytes: the type and Depth category are fixed here, while the
    ''' version and payload come from the caller and go to the base.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.OptiqMDGContractStandingData, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the message. Base fields are reset first, then every field of this class is set to
    ''' sEmptyField, so a field whose tag never arrives holds sEmptyField rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' MarketDataSequenceNumber is assigned here but is not declared among the fields at the
        ' end of this class.
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        SymbolIndex = sEmptyField
        OptiqSegment = sEmptyField
        PartitionID = sEmptyField
        ContractEventDate = sEmptyField
        ExchangeCode = sEmptyField
        ExerciseStyle = sEmptyField
        FlexIndicator = sEmptyField
        ContractName = sEmptyField
        ContractType = sEmptyField
        UnderlyingType = sEmptyField
        PriceIndexLevelDecimals = sEmptyField
        QuantityDecimals = sEmptyField
        AmountDecimals = sEmptyField
        RatioMultiplierDecimals = sEmptyField
        MainDepositary = sEmptyField
        MIC = sEmptyField
        CountryOfExchange = sEmptyField
        ProductCode = sEmptyField
        UnderlyingMIC = sEmptyField
        UnderlyingISINCode = sEmptyField
        UnderlyingExpiry = sEmptyField
        OrderTypeRules = sEmptyField
        SettlementMethod = sEmptyField
        TradingCurrency = sEmptyField
        WholesaleRFCDaysBeforeExpiry = sEmptyField
        WholesaleRFCMinutesBeforeClosing = sEmptyField
        MinimumQuantityForInitiator = sEmptyField
        MinimumQuantityForReactor = sEmptyField
        WholesaleRFCPickUpPerc = sEmptyField
        WholesaleRFCImprovementPeriod = sEmptyField
        AvailableWholesaleTradeType = sEmptyField
        InstrumentDecimalsRatio = sEmptyField
        InstrumentTickSize = sEmptyField
        InstrumentSettlementTickSize = sEmptyField
        InstrumentEDSPTickSize = sEmptyField
        StrikePriceDecimalsRatio = sEmptyField
        DeltaProtectforMM = sEmptyField
        VegaProtectforMM = sEmptyField
        VolumeProtectforMM = sEmptyField
        ContractTradingType = sEmptyField
        ThrottleforIncomingOrders = sEmptyField
        StrikePriceFlexIncrement = sEmptyField
        PremiumPricingTickSize = sEmptyField
        PremiumPricingThreshold = sEmptyField
        TickValue = sEmptyField
        OutrightLISTradeThreshold = sEmptyField
        StrategyLISTradeThreshold = sEmptyField
        OutrightGCrossThreshold = sEmptyField
        StrategyGCrossThreshold = sEmptyField
        LotSize = sEmptyField
        InstrumentUnitExpression = sEmptyField
        TickValueDecimals = sEmptyField
        PricingAlgorithm = sEmptyField
        UnderlyingSubtype = sEmptyField
        MotherStockISIN = sEmptyField
        ReferenceFutureContractSecGrp = sEmptyField
        ' Every scalar field that BuildMessageBytes and BuildMessageXML write is reset above. A
        ' new field needs a line here as well as in ParseTag and both builders.
        InstrumentTickSizeLong = sEmptyField

        ' Fresh lists are required because ParseTag calls StrategyCodes.Add and both builders read
        ' the lists, so a Nothing list would throw NullReferenceException. This also discards
        ' codes from an earlier parse, since ParseTag only appends.
        StrategyCodes = New List(Of String)
        ChannelSets = New List(Of String)
    End Sub

    ''' <summary>
    ''' Produces the outgoing payload in three stages: the text from BaseBuildMessage, every scalar
    ''' field as a tag in a fixed order, then the strategy codes. The whole text is then encoded to
    ''' ASCII bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsb As New System.Text.StringBuilder
        ' Base content goes first, so this message's tags always follow the base's tags.
        lsb.Append(BaseBuildMessage)
        ' Each tag name here must match its Case string in ParseTag exactly, or the value lands in
        ' Case Else when read back. Several wire names differ from the field names; for example,
        ' mDSeqNum carries MarketDataSequenceNumber and exerStyle carries ExerciseStyle.
        AddTag(lsb, "mDSeqNum", MarketDataSequenceNumber, False)
        AddTag(lsb, "rebroadcastIndicator", RebroadcastIndicator, False)
        AddTag(lsb, "symbolIndex", SymbolIndex, False)
        AddTag(lsb, "optiqSegment", OptiqSegment, False)
        AddTag(lsb, "partitionID", PartitionID, False)
        ' The last AddTag argument is chosen per tag: False for the five tags above and True here.
        ' Keep each flag with its own tag when moving or adding lines.
        AddTag(lsb, "contractEventDate", ContractEventDate, True)
        AddTag(lsb, "exchangeCode", ExchangeCode, False)
        AddTag(lsb, "exerStyle", ExerciseStyle, True)
        AddTag(lsb, "flexInd", FlexIndicator, False)
        AddTag(lsb, "contractName", ContractName, False)
        AddTag(lsb, "contractType", ContractType, True)
        AddTag(lsb, "underlyingType", UnderlyingType, False)
        ' The wire name priceDecimals carries PriceIndexLevelDecimals; the XML attribute uses the
        ' field name instead.
        AddTag(lsb, "priceDecimals", PriceIndexLevelDecimals, True)
        AddTag(lsb, "quantityDecimals", QuantityDecimals, True)
        AddTag(lsb, "amountDecimals", AmountDecimals, True)
        AddTag(lsb, "ratioDecimals", RatioMultiplierDecimals, True)
        AddTag(lsb, "mainDepositary", MainDepositary, True)
        AddTag(lsb, "mIC", MIC, True)
        AddTag(lsb, "countryOfExchange", CountryOfExchange, True)
        AddTag(lsb, "productCode", ProductCode, False)
        AddTag(lsb, "underlyingMIC", UnderlyingMIC, True)
        AddTag(lsb, "underlyingISINCode", UnderlyingISINCode, True)
        AddTag(lsb, "underlyingExpiry", UnderlyingExpiry, True)
        AddTag(lsb, "orderTypeRules", OrderTypeRules, True)
        AddTag(lsb, "settlementMethod", SettlementMethod, True)
        AddTag(lsb, "tradingCurrency", TradingCurrency, False)
        AddTag(lsb, "whRFCDaysBeforeExpiry", WholesaleRFCDaysBeforeExpiry, True)
        AddTag(lsb, "whRFCMinutesBeforeClosing", WholesaleRFCMinutesBeforeClosing, True)
        AddTag(lsb, "minimumQuantityForInitiator", MinimumQuantityForInitiator, True)
        AddTag(lsb, "minimumQuantityForReactor", MinimumQuantityForReactor, True)
        AddTag(lsb, "whRFCPickUpPerc", WholesaleRFCPickUpPerc, True)
        AddTag(lsb, "whRFCImprovementPeriod", WholesaleRFCImprovementPeriod, True)
        AddTag(lsb, "availableWholesaleTradeType", AvailableWholesaleTradeType, True)
        AddTag(lsb, "instrumentDecimalsRatio", InstrumentDecimalsRatio, False)
        AddTag(lsb, "instrumentTickSize", InstrumentTickSize, False)
        AddTag(lsb, "instrumentSettlementTickSize", InstrumentSettlementTickSize, False)
        AddTag(lsb, "instrumentEDSPTickSize", InstrumentEDSPTickSize, True)
        AddTag(lsb, "strikePriceDecimalsRatio", StrikePriceDecimalsRatio, True)
        AddTag(lsb, "deltaProtectforMM", DeltaProtectforMM, True)
        AddTag(lsb, "vegaProtectforMM", VegaProtectforMM, True)
        AddTag(lsb, "volumeProtectforMM", VolumeProtectforMM, True)
        AddTag(lsb, "contractTradingType", ContractTradingType, False)
        AddTag(lsb, "throttleforIncomingOrders", ThrottleforIncomingOrders, False)
        AddTag(lsb, "strikePriceFlexIncrement", StrikePriceFlexIncrement, True)
        AddTag(lsb, "premiumPricingTickSize", PremiumPricingTickSize, True)
        AddTag(lsb, "premiumPricingThreshold", PremiumPricingThreshold, True)
        AddTag(lsb, "tickValue", TickValue, True)
        AddTag(lsb, "outrightLISTradeThreshold", OutrightLISTradeThreshold, True)
        AddTag(lsb, "strategyLISTradeThreshold", StrategyLISTradeThreshold, True)
        ' This wire name and the next include "Trade" (outrightGCrossTradeThreshold), while the
        ' field and XML attribute do not. ParseTag matches on the wire spelling.
        AddTag(lsb, "outrightGCrossTradeThreshold", OutrightGCrossThreshold, True)
        AddTag(lsb, "strategyGCrossTradeThreshold", StrategyGCrossThreshold, True)
        AddTag(lsb, "lotSize", LotSize, False)
        AddTag(lsb, "instUnitExp", InstrumentUnitExpression, True)
        AddTag(lsb, "tickValueDecimals", TickValueDecimals, True)
        AddTag(lsb, "pricingAlgorithm", PricingAlgorithm, True)
        AddTag(lsb, "underlyingSubtype", UnderlyingSubtype, True)
        AddTag(lsb, "motherStockISIN", MotherStockISIN, True)
        AddTag(lsb, "referenceFutureContractSecGrp", ReferenceFutureContractSecGrp, True)
        ' Scalar tags end here; the strategy code tags always come after all of them.
        AddTag(lsb, "instrumentTickSizeLong", InstrumentTickSizeLong, True)

        ' An empty list emits nothing at all, not even a zero count.
        If StrategyCodes.Count > 0 Then
            ' For example, codes {"X1","X2"} produce the tag StrategyCodes with value 2, followed
            ' by strategyCode X1 and strategyCode X2. CStr turns the count into its decimal text.
            AddTag(lsb, "StrategyCodes", CStr(StrategyCodes.Count), False)
            ' Codes are written in list order, which is also the order in which ParseTag adds them
            ' back.
            For Each lsTemp As String In StrategyCodes
                AddTag(lsb, "strategyCode", lsTemp, True)
            Next
        End If
        ' Encoding.ASCII replaces any character outside 7-bit ASCII with "?", so such characters
        ' in a field do not survive a round trip through these bytes.
        Return System.Text.Encoding.ASCII.GetBytes(lsb.ToString)
    End Function

    ''' <summary>
    ''' Handles one incoming tag by its name alone; piTag appears only in the trace text for
    ''' unexpected names. Every branch reaches the final Return True, so no tag is ever reported
    ''' back as rejected.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean
        Select Case psTagName
            ' Each Case simply overwrites its field, so if a scalar tag arrives twice the later
            ' value wins.
            Case "mDSeqNum" : MarketDataSequenceNumber = psValue
            Case "rebroadcastIndicator" : RebroadcastIndicator = psValue
            Case "symbolIndex" : SymbolIndex = psValue
            Case "optiqSegment" : OptiqSegment = psValue
            Case "partitionID" : PartitionID = psValue
            Case "contractEventDate" : ContractEventDate = psValue
            Case "exchangeCode" : ExchangeCode = psValue
            Case "exerStyle" : ExerciseStyle = psValue
            Case "flexInd" : FlexIndicator = psValue
            Case "contractName" : ContractName = psValue
            Case "contractType" : ContractType = psValue
            Case "underlyingType" : UnderlyingType = psValue
            Case "priceDecimals" : PriceIndexLevelDecimals = psValue
            Case "quantityDecimals" : QuantityDecimals = psValue
            Case "amountDecimals" : AmountDecimals = psValue
            Case "ratioDecimals" : RatioMultiplierDecimals = psValue
            Case "mainDepositary" : MainDepositary = psValue
            Case "mIC" : MIC = psValue
            Case "countryOfExchange" : CountryOfExchange = psValue
            Case "productCode" : ProductCode = psValue
            Case "underlyingMIC" : UnderlyingMIC = psValue
            Case "underlyingISINCode" : UnderlyingISINCode = psValue
            Case "underlyingExpiry" : UnderlyingExpiry = psValue
            Case "orderTypeRules" : OrderTypeRules = psValue
            Case "settlementMethod" : SettlementMethod = psValue
            Case "tradingCurrency" : TradingCurrency = psValue
            Case "whRFCDaysBeforeExpiry" : WholesaleRFCDaysBeforeExpiry = psValue
            Case "whRFCMinutesBeforeClosing" : WholesaleRFCMinutesBeforeClosing = psValue
            Case "minimumQuantityForInitiator" : MinimumQuantityForInitiator = psValue
            Case "minimumQuantityForReactor" : MinimumQuantityForReactor = psValue
            Case "whRFCPickUpPerc" : WholesaleRFCPickUpPerc = psValue
            Case "whRFCImprovementPeriod" : WholesaleRFCImprovementPeriod = psValue
            Case "availableWholesaleTradeType" : AvailableWholesaleTradeType = psValue
            Case "instrumentDecimalsRatio" : InstrumentDecimalsRatio = psValue
            Case "instrumentTickSize" : InstrumentTickSize = psValue
            Case "instrumentSettlementTickSize" : InstrumentSettlementTickSize = psValue
            Case "instrumentEDSPTickSize" : InstrumentEDSPTickSize = psValue
            Case "strikePriceDecimalsRatio" : StrikePriceDecimalsRatio = psValue
            Case "deltaProtectforMM" : DeltaProtectforMM = psValue
            Case "vegaProtectforMM" : VegaProtectforMM = psValue
            Case "volumeProtectforMM" : VolumeProtectforMM = psValue
            Case "contractTradingType" : ContractTradingType = psValue
            Case "throttleforIncomingOrders" : ThrottleforIncomingOrders = psValue
            Case "strikePriceFlexIncrement" : StrikePriceFlexIncrement = psValue
            Case "premiumPricingTickSize" : PremiumPricingTickSize = psValue
            Case "premiumPricingThreshold" : PremiumPricingThreshold = psValue
            Case "tickValue" : TickValue = psValue
            Case "outrightLISTradeThreshold" : OutrightLISTradeThreshold = psValue
            Case "strategyLISTradeThreshold" : StrategyLISTradeThreshold = psValue
            Case "outrightGCrossTradeThreshold" : OutrightGCrossThreshold = psValue
            Case "strategyGCrossTradeThreshold" : StrategyGCrossThreshold = psValue
            Case "lotSize" : LotSize = psValue
            Case "instUnitExp" : InstrumentUnitExpression = psValue
            Case "tickValueDecimals" : TickValueDecimals = psValue
            Case "pricingAlgorithm" : PricingAlgorithm = psValue
            Case "underlyingSubtype" : UnderlyingSubtype = psValue
            Case "motherStockISIN" : MotherStockISIN = psValue
            Case "referenceFutureContractSecGrp" : ReferenceFutureContractSecGrp = psValue
            Case "instrumentTickSizeLong" : InstrumentTickSizeLong = psValue
            ' The count tag is deliberately consumed without storing anything. The list is rebuilt
            ' from the strategyCode tags themselves, and their number is never checked against
            ' this count.
            Case "StrategyCodes"
            ' Add appends, so duplicate codes are kept in arrival order. Codes accumulate across
            ' parses unless InitMessageData runs in between.
            Case "strategyCode" : StrategyCodes.Add(psValue)
            ' Unrecognised names with an empty or Nothing value are dropped silently; only
            ' unrecognised names with a non-empty value are traced.
            Case Else
                ' Reports through Tracing.EmailTraceOnce with Per.Day. The first text is built
                ' from the tag number and name only, while the formatted message also carries the
                ' value.
                If Not String.IsNullOrEmpty(psValue) Then _
                    Tracing.EmailTraceOnce(Per.Day, String.Format("MsgOptiqMDGContractStandingData.ParseTag(), Tag={0}, TagName={1}", piTag, psTagName), "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Builds a standalone XML view of the message. It creates one element named after MessageType
    ''' and adds the base attributes through SaveBaseAttributes. It then adds one attribute per
    ''' scalar field and one child element per list entry.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim lXMLDoc As New Xml.XmlDocument
        ' The root element's name is MessageType.ToString and it has no namespace.
        Dim lRootNode As Xml.XmlNode = lXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        lXMLDoc.AppendChild(lRootNode)
        ' Base attributes are written before this class's attributes, matching the base-first
        ' order used in BuildMessageBytes.
        SaveBaseAttributes(lRootNode)
        ' Attribute names here are the field names, not the wire tags. For example, this attribute
        ' is MarketDataSequenceNumber, while the same value goes out as mDSeqNum in
        ' BuildMessageBytes.
        XMLUtil.SaveAttribute(lRootNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(lRootNode, "RebroadcastIndicator", RebroadcastIndicator)
        XMLUtil.SaveAttribute(lRootNode, "SymbolIndex", SymbolIndex)
        XMLUtil.SaveAttribute(lRootNode, "OptiqSegment", OptiqSegment)
        XMLUtil.SaveAttribute(lRootNode, "PartitionID", PartitionID)
        XMLUtil.SaveAttribute(lRootNode, "ContractEventDate", ContractEventDate)
        XMLUtil.SaveAttribute(lRootNode, "ExchangeCode", ExchangeCode)
        XMLUtil.SaveAttribute(lRootNode, "ExerciseStyle", ExerciseStyle)
        XMLUtil.SaveAttribute(lRootNode, "FlexIndicator", FlexIndicator)
        XMLUtil.SaveAttribute(lRootNode, "ContractName", ContractName)
        XMLUtil.SaveAttribute(lRootNode, "ContractType", ContractType)
        XMLUtil.SaveAttribute(lRootNode, "UnderlyingType", UnderlyingType)
        XMLUtil.SaveAttribute(lRootNode, "PriceIndexLevelDecimals", PriceIndexLevelDecimals)
        XMLUtil.SaveAttribute(lRootNode, "QuantityDecimals", QuantityDecimals)
        XMLUtil.SaveAttribute(lRootNode, "AmountDecimals", AmountDecimals)
        XMLUtil.SaveAttribute(lRootNode, "RatioMultiplierDecimals", RatioMultiplierDecimals)
        XMLUtil.SaveAttribute(lRootNode, "MainDepositary", MainDepositary)
        XMLUtil.SaveAttribute(lRootNode, "MIC", MIC)
        XMLUtil.SaveAttribute(lRootNode, "CountryOfExchange", CountryOfExchange)
        XMLUtil.SaveAttribute(lRootNode, "ProductCode", ProductCode)
        XMLUtil.SaveAttribute(lRootNode, "UnderlyingMIC", UnderlyingMIC)
        XMLUtil.SaveAttribute(lRootNode, "UnderlyingISINCode", UnderlyingISINCode)
        XMLUtil.SaveAttribute(lRootNode, "UnderlyingExpiry", UnderlyingExpiry)
        XMLUtil.SaveAttribute(lRootNode, "OrderTypeRules", OrderTypeRules)
        XMLUtil.SaveAttribute(lRootNode, "SettlementMethod", SettlementMethod)
        XMLUtil.SaveAttribute(lRootNode, "TradingCurrency", TradingCurrency)
        XMLUtil.SaveAttribute(lRootNode, "WholesaleRFCDaysBeforeExpiry", WholesaleRFCDaysBeforeExpiry)
        XMLUtil.SaveAttribute(lRootNode, "WholesaleRFCMinutesBeforeClosing", WholesaleRFCMinutesBeforeClosing)
        XMLUtil.SaveAttribute(lRootNode, "MinimumQuantityForInitiator", MinimumQuantityForInitiator)
        XMLUtil.SaveAttribute(lRootNode, "MinimumQuantityForReactor", MinimumQuantityForReactor)
        XMLUtil.SaveAttribute(lRootNode, "WholesaleRFCPickUpPerc", WholesaleRFCPickUpPerc)
        XMLUtil.SaveAttribute(lRootNode, "WholesaleRFCImprovementPeriod", WholesaleRFCImprovementPeriod)
        XMLUtil.SaveAttribute(lRootNode, "AvailableWholesaleTradeType", AvailableWholesaleTradeType)
        XMLUtil.SaveAttribute(lRootNode, "InstrumentDecimalsRatio", InstrumentDecimalsRatio)
        XMLUtil.SaveAttribute(lRootNode, "InstrumentTickSize", InstrumentTickSize)
        XMLUtil.SaveAttribute(lRootNode, "InstrumentSettlementTickSize", InstrumentSettlementTickSize)
        XMLUtil.SaveAttribute(lRootNode, "InstrumentEDSPTickSize", InstrumentEDSPTickSize)
        XMLUtil.SaveAttribute(lRootNode, "StrikePriceDecimalsRatio", StrikePriceDecimalsRatio)
        XMLUtil.SaveAttribute(lRootNode, "DeltaProtectforMM", DeltaProtectforMM)
        XMLUtil.SaveAttribute(lRootNode, "VegaProtectforMM", VegaProtectforMM)
        XMLUtil.SaveAttribute(lRootNode, "VolumeProtectforMM", VolumeProtectforMM)
        XMLUtil.SaveAttribute(lRootNode, "ContractTradingType", ContractTradingType)
        XMLUtil.SaveAttribute(lRootNode, "ThrottleforIncomingOrders", ThrottleforIncomingOrders)
        XMLUtil.SaveAttribute(lRootNode, "StrikePriceFlexIncrement", StrikePriceFlexIncrement)
        XMLUtil.SaveAttribute(lRootNode, "PremiumPricingTickSize", PremiumPricingTickSize)
        XMLUtil.SaveAttribute(lRootNode, "PremiumPricingThreshold", PremiumPricingThreshold)
        XMLUtil.SaveAttribute(lRootNode, "TickValue", TickValue)
        XMLUtil.SaveAttribute(lRootNode, "OutrightLISTradeThreshold", OutrightLISTradeThreshold)
        XMLUtil.SaveAttribute(lRootNode, "StrategyLISTradeThreshold", StrategyLISTradeThreshold)
        XMLUtil.SaveAttribute(lRootNode, "OutrightGCrossThreshold", OutrightGCrossThreshold)
        XMLUtil.SaveAttribute(lRootNode, "StrategyGCrossThreshold", StrategyGCrossThreshold)
        XMLUtil.SaveAttribute(lRootNode, "LotSize", LotSize)
        XMLUtil.SaveAttribute(lRootNode, "InstrumentUnitExpression", InstrumentUnitExpression)
        XMLUtil.SaveAttribute(lRootNode, "TickValueDecimals", TickValueDecimals)
        XMLUtil.SaveAttribute(lRootNode, "PricingAlgorithm", PricingAlgorithm)
        XMLUtil.SaveAttribute(lRootNode, "UnderlyingSubtype", UnderlyingSubtype)
        XMLUtil.SaveAttribute(lRootNode, "MotherStockISIN", MotherStockISIN)
        XMLUtil.SaveAttribute(lRootNode, "ReferenceFutureContractSecGrp", ReferenceFutureContractSecGrp)
        XMLUtil.SaveAttribute(lRootNode, "InstrumentTickSizeLong", InstrumentTickSizeLong)

        ' Adds one StrategyCode child per code, in list order, each holding its code in an
        ' attribute of the same name. An empty list adds no children and no count.
        For Each lsTemp As String In StrategyCodes
            Dim lOrderNode As Xml.XmlNode = lXMLDoc.CreateNode(Xml.XmlNodeType.Element, "StrategyCode", "")
            lRootNode.AppendChild(lOrderNode)
            XMLUtil.SaveAttribute(lOrderNode, "StrategyCode", lsTemp)
        Next
        ' ChannelSets entries are rendered the same way, as ChannelSet children after all the
        ' StrategyCode children.
        For Each lsTemp As String In ChannelSets
            Dim lOrderNode As Xml.XmlNode = lXMLDoc.CreateNode(Xml.XmlNodeType.Element, "ChannelSet", "")
            lRootNode.AppendChild(lOrderNode)
            XMLUtil.SaveAttribute(lOrderNode, "ChannelSet", lsTemp)
        Next
        ' Returns only the root element's markup, without any XML declaration, as a string for the
        ' caller to embed or store.
        Return lRootNode.OuterXml
    End Function

    ''' <summary>
    ''' The fields below hold values exactly as received or assigned, with no conversion or
    ''' validation. They are Nothing until InitMessageData sets them to sEmptyField.
    ''' </summary>
    Public RebroadcastIndicator As String
    Public SymbolIndex As String
    Public OptiqSegment As String
    Public PartitionID As String
    Public ContractEventDate As String
    Public ExchangeCode As String
    Public ExerciseStyle As String
    Public FlexIndicator As String
    Public ContractName As String
    Public ContractType As String
    Public UnderlyingType As String
    Public PriceIndexLevelDecimals As String
    Public QuantityDecimals As String
    Public AmountDecimals As String
    Public RatioMultiplierDecimals As String
    Public MainDepositary As String
    Public MIC As String
    Public CountryOfExchange As String
    Public ProductCode As String
    Public UnderlyingMIC As String
    Public UnderlyingISINCode As String
    Public UnderlyingExpiry As String
    Public OrderTypeRules As String
    Public SettlementMethod As String
    Public TradingCurrency As String
    Public WholesaleRFCDaysBeforeExpiry As String
    Public WholesaleRFCMinutesBeforeClosing As String
    Public MinimumQuantityForInitiator As String
    Public MinimumQuantityForReactor As String
    Public WholesaleRFCPickUpPerc As String
    Public WholesaleRFCImprovementPeriod As String
    Public AvailableWholesaleTradeType As String
    Public InstrumentDecimalsRatio As String
    Public InstrumentTickSize As String
    Public InstrumentSettlementTickSize As String
    Public InstrumentEDSPTickSize As String
    Public StrikePriceDecimalsRatio As String
    Public DeltaProtectforMM As String
    Public VegaProtectforMM As String
    Public VolumeProtectforMM As String
    Public ContractTradingType As String
    Public ThrottleforIncomingOrders As String
    Public StrikePriceFlexIncrement As String
    Public PremiumPricingTickSize As String
    Public PremiumPricingThreshold As String
    Public TickValue As String
    Public OutrightLISTradeThreshold As String
    Public StrategyLISTradeThreshold As String
    Public OutrightGCrossThreshold As String
    Public StrategyGCrossThreshold As String
    Public LotSize As String
    Public InstrumentUnitExpression As String
    Public TickValueDecimals As String
    Public PricingAlgorithm As String
    Public UnderlyingSubtype As String
    Public MotherStockISIN As String
    Public ReferenceFutureContractSecGrp As String
    Public InstrumentTickSizeLong As String
    ''' <summary>
    ''' Filled by ParseTag from repeated strategyCode tags and written by both builders; it must not
    ''' be Nothing when any of them runs.
    ''' </summary>
    Public StrategyCodes As List(Of String)
    ''' <summary>
    ''' Within this class only BuildMessageXML reads this list. It must be non-Nothing when that
    ''' method runs, which InitMessageData ensures.
    ''' </summary>
    Public ChannelSets As List(Of String)
End Class
