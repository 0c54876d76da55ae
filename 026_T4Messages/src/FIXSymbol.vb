' Holds one instrument's definition as a flat set of string fields plus fourteen repeating-group
' lists, and writes it into an XML tree. AddMessageXML appends one Symbol element under the
' caller's node and writes every scalar field onto it as an attribute through
' XMLUtil.SaveAttribute. It then hands that same element to each group item's own AddMessageXML,
' so the items become its children. Callers fill the public fields and lists first and call
' AddMessageXML afterwards, because the element reflects field values at the moment of the call.
' ToString gives a short summary built from four of the fields.
Imports System.Xml

''' <summary>
''' Symbol
''' </summary>
Public Class FIXSymbol
    ''' <summary>
    ''' Every scalar field is a String that starts as "" rather than Nothing, so AddMessageXML
    ''' passes a String instance to SaveAttribute unless a caller assigns Nothing explicitly. Values
    ''' are kept as text and are not parsed, range-checked or format-checked anywhere in this class,
    ''' so a date or price field holds whatever string was assigned.
    ''' </summary>
    Public MarketTypeID As String = ""
    ''' <summary>
    ''' Written as an attribute named Symbol on an element that is itself named Symbol, and also the
    ''' first value shown by ToString.
    ''' </summary>
    Public Symbol As String = ""
    Public OrderQty As String = ""
    Public Side As String = ""
    Public TransactTime As String = ""
    Public SecurityID As String = ""
    Public SecurityIDSource As String = ""
    Public StrategySecurityID As String = ""
    Public QuoteType As String = ""
    Public ProductComplex As String = ""
    Public CFICode As String = ""
    Public PromptType As String = ""
    Public MaturityDate As String = ""
    Public MaturityRollingPrompt As String = ""
    Public RollingPromptDate As String = ""
    Public MaturityAveragePrompt As String = ""
    Public SecurityStrikeType As String = ""
    Public PutOrCall As String = ""
    Public StrikePrice As String = ""
    Public StrikePricePrecision As String = ""
    Public PricePrecision As String = ""
    ''' <summary>
    ''' Each GroupList field is created together with the object, so a fresh FIXSymbol can be
    ''' serialized without filling any list, and an empty list adds no children. Replacing a list
    ''' field with Nothing would make its For Each in AddMessageXML throw NullReferenceException.
    ''' Strikes is declared here among the scalars, but its items are written as the eighth group,
    ''' after SecurityAltIDs.
    ''' </summary>
    Public Strikes As New MsgFIXRoot.GroupList(Of FIXStrike)
    Public LowExercisePriceOptionIndicator As String = ""
    Public BlockTradeEligibilityIndicator As String = ""
    Public GTAllowed As String = ""
    Public ValuationMethod As String = ""
    Public SettlMethod As String = ""
    Public SettlSubMethod As String = ""
    Public SecurityType As String = ""
    Public Text As String = ""
    Public Currency As String = ""
    Public TotalNumSecurities As String = ""
    Public TotNumReports As String = ""
    Public TradingReferencePrice As String = ""
    Public SettlPriceType As String = ""
    Public HighLimitPrice As String = ""
    Public LowLimitPrice As String = ""
    Public SecurityGroup As String = ""
    Public ApplID As String = ""
    Public UserDefinedInstrument As String = ""
    Public SecurityDesc As String = ""
    Public TradingSessionID As String = ""
    Public TradingSessionSubID As String = ""
    Public SecurityExchange As String = ""
    Public UnderlyingProduct As String = ""
    Public ExpirationCycle As String = ""
    Public UnitOfMeasureQty As String = ""
    Public StrikeCurrency As String = ""
    Public OptionExpirationType As String = ""
    Public MinTradeVol As String = ""
    Public MaxTradeVol As String = ""
    Public SettlCurrency As String = ""
    Public MatchAlgorithm As String = ""
    Public SecuritySubType As String = ""
    Public LegRatioMultiplier As String = ""
    Public PriceNotation As String = ""
    Public LastFragment As String = ""
    Public ExchangeSilo As String = ""
    Public MaxPriceVariation As String = ""
    Public MaturityMonthYear As String = ""
    Public MaturityDay As String = ""
    Public MinPriceIncrement As String = ""
    Public MinPriceIncrementAmount As String = ""
    ''' <summary>
    ''' The attribute names in AddMessageXML are separate string literals spelled the same as these
    ''' fields, not taken from the field names. Renaming OffExchangeIncremenetPrice or
    ''' OffExchangeIncremenetQty therefore leaves the XML attribute name unchanged, and changing a
    ''' literal changes what every consumer of the XML must look for.
    ''' </summary>
    Public OffExchangeIncremenetPrice As String = ""
    Public OffExchangeIncremenetQty As String = ""
    Public DisplayFactor As String = ""
    Public MinCabPrice As String = ""
    Public PriceRatio As String = ""
    Public ContractMultiplierUnit As String = ""
    Public FlowScheduleType As String = ""
    Public ContractMultiplier As String = ""
    Public UnitofMeasure As String = ""
    Public AssetType As String = ""
    Public AssetSubType As String = ""
    Public DecayQuantity As String = ""
    Public DecayStartDate As String = ""
    Public OriginalContractSize As String = ""
    Public TradingReferenceDate As String = ""
    Public OpenInterestQty As String = ""
    Public ClearedVolume As String = ""
    Public SecurityUpdateAction As String = ""
    Public Product As String = ""
    Public OptPayoutType As String = ""
    Public CapPrice As String = ""
    Public FloorPrice As String = ""
    Public PremPriceTickBreakPoint As String = ""
    Public PremPriceTickAbove As String = ""
    Public PremPriceTickBelow As String = ""
    Public IsMonthlyContract As String = ""
    Public OptAttribute As String = ""
    Public ExerciseStyle As String = ""
    Public OrigStrikePrice As String = ""
    Public ContractGenerationNumber As String = ""
    Public SecurityStatus As String = ""
    Public SecurityTradingStatus As String = ""
    Public MarketCondition As String = ""
    Public Events As New MsgFIXRoot.GroupList(Of FIXEvent)
    Public FeedTypes As New MsgFIXRoot.GroupList(Of FIXFeedType)
    Public Underlyings As New MsgFIXRoot.GroupList(Of FIXUnderlying)
    Public InstAttribs As New MsgFIXRoot.GroupList(Of FIXInstAttrib)
    Public Legs As New MsgFIXRoot.GroupList(Of FIXLeg)
    Public LotTypes As New MsgFIXRoot.GroupList(Of FIXLotType)
    ''' <summary>
    ''' SecurityAltIDs and UnderlyingSecurityAltIDs hold the same item type. Both are written
    ''' through FIXSecurityAltID.AddMessageXML onto the same Symbol element.
    ''' </summary>
    Public SecurityAltIDs As New MsgFIXRoot.GroupList(Of FIXSecurityAltID)
    Public MarketSegments As New MsgFIXRoot.GroupList(Of FIXMarketSegment)
    Public SecurityClassifications As New MsgFIXRoot.GroupList(Of FIXSecurityClassification)
    Public Asset As String = ""
    Public TickRule As String = ""
    Public MainFraction As String = ""
    Public SubFraction As String = ""
    Public MatchEventIndicator As String = ""
    Public MDSecurityTradingStatus As String = ""
    Public PriceDisplayFormat As String = ""
    Public SecurityTradingEvent As String = ""
    Public TESSecurityStatus As String = ""
    Public SoldOutIndicator As String = ""
    Public RefTickTableID As String = ""
    Public InstrumentParties As New MsgFIXRoot.GroupList(Of FIXInstrumentParty)
    Public MinPriceIncrementClearing As String = ""
    Public UnderlyingStrategySymbol As String = ""
    Public IncrementPrice As String = ""
    Public IncrementQty As String = ""
    Public MinPrice As String = ""
    Public MaxPrice As String = ""
    Public NumOfDecimalPrice As String = ""
    Public NumOfDecimalQty As String = ""
    Public ProductID As String = ""
    Public BaseNumLots As String = ""
    Public ClearedAlias As String = ""
    Public Denominator As String = ""
    Public ImpliedType As String = ""
    Public PriceDenomination As String = ""
    Public PriceUnit As String = ""
    Public NumOfDecimalStrikePrice As String = ""
    Public NumOfCycles As String = ""
    Public LotSizeMultiplier As String = ""
    Public BlockOnly As String = ""
    Public FlexAllowed As String = ""
    Public MiFIDRegulatedMarket As String = ""
    Public TestMarketIndicator As String = ""
    Public ScreenTickValue As String = ""
    Public BlockTickValue As String = ""
    Public UDSAllowed As String = ""
    Public RefSprdProductID As String = ""
    Public BlockDetails As New MsgFIXRoot.GroupList(Of FIXBlockDetails)()
    Public DepositType As String = ""
    Public Issuer As String = ""
    Public IssueDate As String = ""
    Public UnderlyingSymbol As String = ""
    Public CouponRate As String = ""
    Public PreviousCouponPaymentDate As String = ""
    Public CouponPaymentDate As String = ""
    Public CouponDayCount As String = ""
    Public CouponType As String = ""
    Public CountryOfIssue As String = ""
    Public RoundLot As String = ""
    Public FlatIndicator As String = ""
    Public AbbreviatedPrice As String = ""
    Public ContractDate As String = ""
    Public ContractDateType As String = ""
    Public ContractMonthYear As String = ""
    Public ContractWeek As String = ""
    Public ContractWeekYear As String = ""
    Public ContractQuarter As String = ""
    Public ContractCycleType As String = ""
    Public ContractDisplayInstruction As String = ""
    Public QuotingStartTime As String = ""
    Public QuotingEndTime As String = ""
    Public InstrumentAuctionType As String = ""
    Public MidpointTrading As String = ""
    Public MidpointExecVenueID As String = ""
    Public WarrantType As String = ""
    Public CoverIndicator As String = ""
    Public TesTickRules As New MsgFIXRoot.GroupList(Of FIXTesTickRule)()
    Public LegDealsSuppressed As String = ""
    Public ProductName As String = ""
    Public StripType As String = ""
    Public StripName As String = ""
    Public HubID As String = ""
    Public HubName As String = ""
    Public HubAlias As String = ""
    Public PhysicalCode As String = ""
    Public OverrideBlockMin As String = ""
    Public HighPx As String = ""
    Public LowPx As String = ""
    Public ContractIdentificationEligibility As String = ""
    Public IsPrimary As String = ""
    Public ContractCycleSubType As String = ""
    Public ContractFrequency As String = ""
    Public DisplayDay As String = ""
    Public DisplayRelativeDay As String = ""
    Public DisplayWeek As String = ""
    Public DisplayDayOfWeek As String = ""
    Public DisplayMonth As String = ""
    Public DisplayQuarter As String = ""
    Public DisplaySeason As String = ""
    Public DisplayYear As String = ""
    Public DisplayName As String = ""
    Public VolatilityCorridorOpeningAuction As String = ""
    Public VolatilityCorridorIntradayAuction As String = ""
    Public VolatilityCorridorClosingAuction As String = ""
    Public VolatilityCorridorContinuous As String = ""
    Public FirstTradeDate As String = ""
    Public LastTradeDate As String = ""
    Public FirstNoticeDate As String = ""
    Public LastNoticeDate As String = ""
    Public FirstDeliveryDate As String = ""
    Public LastDeliveryDate As String = ""
    Public ValuationDate As String = ""
    ''' <summary>
    ''' Declared last and written last, after the TesTickRules children.
    ''' </summary>
    Public UnderlyingSecurityAltIDs As New MsgFIXRoot.GroupList(Of FIXSecurityAltID)

    ''' <summary>
    ''' Appends exactly one new Symbol element under poNode per call, so calling it twice on the
    ''' same parent yields two sibling Symbol elements rather than updating the first. Nothing is
    ''' returned; the caller reaches the new element only through poNode's children. poNode must
    ''' belong to a document. The element is created from poNode.OwnerDocument, which is Nothing
    ''' when poNode is the XmlDocument itself, so passing the document node throws
    ''' NullReferenceException at the CreateNode call.
    ''' </summary>
    Sub AddMessageXML(poNode As XmlNode)
        ' An empty namespace URI puts the new element in no namespace, whatever namespace poNode
        ' is in; the literal "Symbol" is the element name consumers will see.
        Dim loNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Symbol", "")
        ' The element is attached before any attribute is set, so later writes go straight into
        ' the live tree. It also means an exception part-way through leaves a partly filled Symbol
        ' element already attached to poNode.
        poNode.AppendChild(loNode)

        ' There is one call per scalar field, and each scalar field declared above has exactly one
        ' call here. A newly added field reaches the XML only once a matching SaveAttribute line
        ' is added. Empty strings are passed through unchecked, so whether an empty value produces
        ' an attribute is decided inside XMLUtil.SaveAttribute, not here.
        XMLUtil.SaveAttribute(loNode, "MarketTypeID", MarketTypeID)
        XMLUtil.SaveAttribute(loNode, "Symbol", Symbol)
        XMLUtil.SaveAttribute(loNode, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(loNode, "Side", Side)
        XMLUtil.SaveAttribute(loNode, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(loNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(loNode, "SecurityIDSource", SecurityIDSource)
        XMLUtil.SaveAttribute(loNode, "StrategySecurityID", StrategySecurityID)
        XMLUtil.SaveAttribute(loNode, "QuoteType", QuoteType)
        XMLUtil.SaveAttribute(loNode, "CFICode", CFICode)
        XMLUtil.SaveAttribute(loNode, "PromptType", PromptType)
        XMLUtil.SaveAttribute(loNode, "MaturityDate", MaturityDate)
        ' In a few places the attribute order differs from the declaration order. MaturityDay
        ' follows MaturityDate, ProductComplex follows PricePrecision, and IsMonthlyContract
        ' follows Currency. Attribute order has no meaning to an XML parser, but it is the order
        ' that appears in serialized text, so text comparisons of the output depend on this
        ' sequence.
        XMLUtil.SaveAttribute(loNode, "MaturityDay", MaturityDay)
        XMLUtil.SaveAttribute(loNode, "MaturityRollingPrompt", MaturityRollingPrompt)
        XMLUtil.SaveAttribute(loNode, "RollingPromptDate", RollingPromptDate)
        XMLUtil.SaveAttribute(loNode, "MaturityAveragePrompt", MaturityAveragePrompt)
        XMLUtil.SaveAttribute(loNode, "SecurityStrikeType", SecurityStrikeType)
        XMLUtil.SaveAttribute(loNode, "PutOrCall", PutOrCall)
        XMLUtil.SaveAttribute(loNode, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(loNode, "StrikePricePrecision", StrikePricePrecision)
        XMLUtil.SaveAttribute(loNode, "PricePrecision", PricePrecision)
        XMLUtil.SaveAttribute(loNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(loNode, "LowExercisePriceOptionIndicator", LowExercisePriceOptionIndicator)
        XMLUtil.SaveAttribute(loNode, "BlockTradeEligibilityIndicator", BlockTradeEligibilityIndicator)
        XMLUtil.SaveAttribute(loNode, "GTAllowed", GTAllowed)
        XMLUtil.SaveAttribute(loNode, "ValuationMethod", ValuationMethod)
        XMLUtil.SaveAttribute(loNode, "SettlMethod", SettlMethod)
        XMLUtil.SaveAttribute(loNode, "SettlSubMethod", SettlSubMethod)
        XMLUtil.SaveAttribute(loNode, "SecurityType", SecurityType)
        XMLUtil.SaveAttribute(loNode, "Text", Text)
        XMLUtil.SaveAttribute(loNode, "Currency", Currency)
        XMLUtil.SaveAttribute(loNode, "IsMonthlyContract", IsMonthlyContract)
        XMLUtil.SaveAttribute(loNode, "TotalNumSecurities", TotalNumSecurities)
        XMLUtil.SaveAttribute(loNode, "TotNumReports", TotNumReports)
        XMLUtil.SaveAttribute(loNode, "TradingReferencePrice", TradingReferencePrice)
        XMLUtil.SaveAttribute(loNode, "SettlPriceType", SettlPriceType)
        XMLUtil.SaveAttribute(loNode, "HighLimitPrice", HighLimitPrice)
        XMLUtil.SaveAttribute(loNode, "LowLimitPrice", LowLimitPrice)
        XMLUtil.SaveAttribute(loNode, "SecurityGroup", SecurityGroup)
        XMLUtil.SaveAttribute(loNode, "ApplID", ApplID)
        XMLUtil.SaveAttribute(loNode, "UserDefinedInstrument", UserDefinedInstrument)
        XMLUtil.SaveAttribute(loNode, "SecurityDesc", SecurityDesc)
        XMLUtil.SaveAttribute(loNode, "TradingSessionID", TradingSessionID)
        XMLUtil.SaveAttribute(loNode, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute(loNode, "SecurityExchange", SecurityExchange)
        XMLUtil.SaveAttribute(loNode, "UnderlyingProduct", UnderlyingProduct)
        XMLUtil.SaveAttribute(loNode, "ExpirationCycle", ExpirationCycle)
        XMLUtil.SaveAttribute(loNode, "UnitOfMeasureQty", UnitOfMeasureQty)
        XMLUtil.SaveAttribute(loNode, "StrikeCurrency", StrikeCurrency)
        XMLUtil.SaveAttribute(loNode, "OptionExpirationType", OptionExpirationType)
        XMLUtil.SaveAttribute(loNode, "MinTradeVol", MinTradeVol)
        XMLUtil.SaveAttribute(loNode, "MaxTradeVol", MaxTradeVol)
        XMLUtil.SaveAttribute(loNode, "SettlCurrency", SettlCurrency)
        XMLUtil.SaveAttribute(loNode, "MatchAlgorithm", MatchAlgorithm)
        XMLUtil.SaveAttribute(loNode, "SecuritySubType", SecuritySubType)
        XMLUtil.SaveAttribute(loNode, "LegRatioMultiplier", LegRatioMultiplier)
        XMLUtil.SaveAttribute(loNode, "PriceNotation", PriceNotation)
        XMLUtil.SaveAttribute(loNode, "LastFragment", LastFragment)
        XMLUtil.SaveAttribute(loNode, "ExchangeSilo", ExchangeSilo)
        XMLUtil.SaveAttribute(loNode, "MaxPriceVariation", MaxPriceVariation)
        XMLUtil.SaveAttribute(loNode, "MaturityMonthYear", MaturityMonthYear)
        XMLUtil.SaveAttribute(loNode, "MinPriceIncrement", MinPriceIncrement)
        XMLUtil.SaveAttribute(loNode, "MinPriceIncrementAmount", MinPriceIncrementAmount)
        XMLUtil.SaveAttribute(loNode, "OffExchangeIncremenetPrice", OffExchangeIncremenetPrice)
        XMLUtil.SaveAttribute(loNode, "OffExchangeIncremenetQty", OffExchangeIncremenetQty)
        XMLUtil.SaveAttribute(loNode, "DisplayFactor", DisplayFactor)
        XMLUtil.SaveAttribute(loNode, "MinCabPrice", MinCabPrice)
        XMLUtil.SaveAttribute(loNode, "PriceRatio", PriceRatio)
        XMLUtil.SaveAttribute(loNode, "ContractMultiplierUnit", ContractMultiplierUnit)
        XMLUtil.SaveAttribute(loNode, "FlowScheduleType", FlowScheduleType)
        XMLUtil.SaveAttribute(loNode, "ContractMultiplier", ContractMultiplier)
        XMLUtil.SaveAttribute(loNode, "UnitofMeasure", UnitofMeasure)
        XMLUtil.SaveAttribute(loNode, "AssetType", AssetType)
        XMLUtil.SaveAttribute(loNode, "AssetSubType", AssetSubType)
        XMLUtil.SaveAttribute(loNode, "DecayQuantity", DecayQuantity)
        XMLUtil.SaveAttribute(loNode, "DecayStartDate", DecayStartDate)
        XMLUtil.SaveAttribute(loNode, "OriginalContractSize", OriginalContractSize)
        XMLUtil.SaveAttribute(loNode, "TradingReferenceDate", TradingReferenceDate)
        XMLUtil.SaveAttribute(loNode, "OpenInterestQty", OpenInterestQty)
        XMLUtil.SaveAttribute(loNode, "ClearedVolume", ClearedVolume)
        XMLUtil.SaveAttribute(loNode, "SecurityUpdateAction", SecurityUpdateAction)
        XMLUtil.SaveAttribute(loNode, "Product", Product)
        XMLUtil.SaveAttribute(loNode, "OptPayoutType", OptPayoutType)
        XMLUtil.SaveAttribute(loNode, "CapPrice", CapPrice)
        XMLUtil.SaveAttribute(loNode, "FloorPrice", FloorPrice)
        XMLUtil.SaveAttribute(loNode, "PremPriceTickBreakPoint", PremPriceTickBreakPoint)
        XMLUtil.SaveAttribute(loNode, "PremPriceTickAbove", PremPriceTickAbove)
        XMLUtil.SaveAttribute(loNode, "PremPriceTickBelow", PremPriceTickBelow)
        ' These four calls are the only ones that pass a fourth argument, False, to SaveAttribute;
        ' every other call omits it. Any difference in how OptAttribute, ExerciseStyle,
        ' OrigStrikePrice and ContractGenerationNumber are written comes from that argument inside
        ' XMLUtil.SaveAttribute, so keep it when moving or copying these lines.
        XMLUtil.SaveAttribute(loNode, "OptAttribute", OptAttribute, False)
        XMLUtil.SaveAttribute(loNode, "ExerciseStyle", ExerciseStyle, False)
        XMLUtil.SaveAttribute(loNode, "OrigStrikePrice", OrigStrikePrice, False)
        XMLUtil.SaveAttribute(loNode, "ContractGenerationNumber", ContractGenerationNumber, False)
        XMLUtil.SaveAttribute(loNode, "SecurityStatus", SecurityStatus)
        XMLUtil.SaveAttribute(loNode, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(loNode, "MarketCondition", MarketCondition)
        XMLUtil.SaveAttribute(loNode, "Asset", Asset)
        XMLUtil.SaveAttribute(loNode, "TickRule", TickRule)
        XMLUtil.SaveAttribute(loNode, "MainFraction", MainFraction)
        XMLUtil.SaveAttribute(loNode, "SubFraction", SubFraction)
        XMLUtil.SaveAttribute(loNode, "MatchEventIndicator", MatchEventIndicator)
        XMLUtil.SaveAttribute(loNode, "MDSecurityTradingStatus", MDSecurityTradingStatus)
        XMLUtil.SaveAttribute(loNode, "PriceDisplayFormat", PriceDisplayFormat)
        XMLUtil.SaveAttribute(loNode, "SecurityTradingEvent", SecurityTradingEvent)
        XMLUtil.SaveAttribute(loNode, "TESSecurityStatus", TESSecurityStatus)
        XMLUtil.SaveAttribute(loNode, "SoldOutIndicator", SoldOutIndicator)
        XMLUtil.SaveAttribute(loNode, "RefTickTableID", RefTickTableID)
        XMLUtil.SaveAttribute(loNode, "MinPriceIncrementClearing", MinPriceIncrementClearing)
        XMLUtil.SaveAttribute(loNode, "UnderlyingStrategySymbol", UnderlyingStrategySymbol)
        XMLUtil.SaveAttribute(loNode, "IncrementPrice", IncrementPrice)
        XMLUtil.SaveAttribute(loNode, "IncrementQty", IncrementQty)
        XMLUtil.SaveAttribute(loNode, "MinPrice", MinPrice)
        XMLUtil.SaveAttribute(loNode, "MaxPrice", MaxPrice)
        XMLUtil.SaveAttribute(loNode, "NumOfDecimalPrice", NumOfDecimalPrice)
        XMLUtil.SaveAttribute(loNode, "NumOfDecimalQty", NumOfDecimalQty)
        XMLUtil.SaveAttribute(loNode, "ProductID", ProductID)
        XMLUtil.SaveAttribute(loNode, "BaseNumLots", BaseNumLots)
        XMLUtil.SaveAttribute(loNode, "ClearedAlias", ClearedAlias)
        XMLUtil.SaveAttribute(loNode, "Denominator", Denominator)
        XMLUtil.SaveAttribute(loNode, "ImpliedType", ImpliedType)
        XMLUtil.SaveAttribute(loNode, "PriceDenomination", PriceDenomination)
        XMLUtil.SaveAttribute(loNode, "PriceUnit", PriceUnit)
        XMLUtil.SaveAttribute(loNode, "NumOfDecimalStrikePrice", NumOfDecimalStrikePrice)
        XMLUtil.SaveAttribute(loNode, "NumOfCycles", NumOfCycles)
        XMLUtil.SaveAttribute(loNode, "LotSizeMultiplier", LotSizeMultiplier)
        XMLUtil.SaveAttribute(loNode, "BlockOnly", BlockOnly)
        XMLUtil.SaveAttribute(loNode, "FlexAllowed", FlexAllowed)
        XMLUtil.SaveAttribute(loNode, "MiFIDRegulatedMarket", MiFIDRegulatedMarket)
        XMLUtil.SaveAttribute(loNode, "TestMarketIndicator", TestMarketIndicator)
        XMLUtil.SaveAttribute(loNode, "ScreenTickValue", ScreenTickValue)
        XMLUtil.SaveAttribute(loNode, "BlockTickValue", BlockTickValue)
        XMLUtil.SaveAttribute(loNode, "UDSAllowed", UDSAllowed)
        XMLUtil.SaveAttribute(loNode, "RefSprdProductID", RefSprdProductID)
        XMLUtil.SaveAttribute(loNode, "DepositType", DepositType)
        XMLUtil.SaveAttribute(loNode, "Issuer", Issuer)
        XMLUtil.SaveAttribute(loNode, "IssueDate", IssueDate)
        XMLUtil.SaveAttribute(loNode, "UnderlyingSymbol", UnderlyingSymbol)
        XMLUtil.SaveAttribute(loNode, "CouponRate", CouponRate)
        XMLUtil.SaveAttribute(loNode, "PreviousCouponPaymentDate", PreviousCouponPaymentDate)
        XMLUtil.SaveAttribute(loNode, "CouponPaymentDate", CouponPaymentDate)
        XMLUtil.SaveAttribute(loNode, "CouponDayCount", CouponDayCount)
        XMLUtil.SaveAttribute(loNode, "CouponType", CouponType)
        XMLUtil.SaveAttribute(loNode, "CountryOfIssue", CountryOfIssue)
        XMLUtil.SaveAttribute(loNode, "RoundLot", RoundLot)
        XMLUtil.SaveAttribute(loNode, "FlatIndicator", FlatIndicator)
        XMLUtil.SaveAttribute(loNode, "AbbreviatedPrice", AbbreviatedPrice)
        XMLUtil.SaveAttribute(loNode, "ContractDate", ContractDate)
        XMLUtil.SaveAttribute(loNode, "ContractDateType", ContractDateType)
        XMLUtil.SaveAttribute(loNode, "ContractMonthYear", ContractMonthYear)
        XMLUtil.SaveAttribute(loNode, "ContractWeek", ContractWeek)
        XMLUtil.SaveAttribute(loNode, "ContractWeekYear", ContractWeekYear)
        XMLUtil.SaveAttribute(loNode, "ContractQuarter", ContractQuarter)
        XMLUtil.SaveAttribute(loNode, "ContractCycleType", ContractCycleType)
        XMLUtil.SaveAttribute(loNode, "ContractDisplayInstruction", ContractDisplayInstruction)
        XMLUtil.SaveAttribute(loNode, "QuotingStartTime", QuotingStartTime)
        XMLUtil.SaveAttribute(loNode, "QuotingEndTime", QuotingEndTime)
        XMLUtil.SaveAttribute(loNode, "InstrumentAuctionType", InstrumentAuctionType)
        XMLUtil.SaveAttribute(loNode, "MidpointTrading", MidpointTrading)
        XMLUtil.SaveAttribute(loNode, "MidpointExecVenueID", MidpointExecVenueID)
        XMLUtil.SaveAttribute(loNode, "WarrantType", WarrantType)
        XMLUtil.SaveAttribute(loNode, "CoverIndicator", CoverIndicator)
        XMLUtil.SaveAttribute(loNode, "LegDealsSuppressed", LegDealsSuppressed)
        XMLUtil.SaveAttribute(loNode, "ProductName", ProductName)
        XMLUtil.SaveAttribute(loNode, "StripType", StripType)
        XMLUtil.SaveAttribute(loNode, "StripName", StripName)
        XMLUtil.SaveAttribute(loNode, "HubID", HubID)
        XMLUtil.SaveAttribute(loNode, "HubName", HubName)
        XMLUtil.SaveAttribute(loNode, "HubAlias", HubAlias)
        XMLUtil.SaveAttribute(loNode, "PhysicalCode", PhysicalCode)
        XMLUtil.SaveAttribute(loNode, "OverrideBlockMin", OverrideBlockMin)
        XMLUtil.SaveAttribute(loNode, "HighPx", HighPx)
        XMLUtil.SaveAttribute(loNode, "LowPx", LowPx)
        XMLUtil.SaveAttribute(loNode, "ContractIdentificationEligibility", ContractIdentificationEligibility)
        XMLUtil.SaveAttribute(loNode, "IsPrimary", IsPrimary)
        XMLUtil.SaveAttribute(loNode, "ContractCycleSubType", ContractCycleSubType)
        XMLUtil.SaveAttribute(loNode, "ContractFrequency", ContractFrequency)
        XMLUtil.SaveAttribute(loNode, "DisplayDay", DisplayDay)
        XMLUtil.SaveAttribute(loNode, "DisplayRelativeDay", DisplayRelativeDay)
        XMLUtil.SaveAttribute(loNode, "DisplayWeek", DisplayWeek)
        XMLUtil.SaveAttribute(loNode, "DisplayDayOfWeek", DisplayDayOfWeek)
        XMLUtil.SaveAttribute(loNode, "DisplayMonth", DisplayMonth)
        XMLUtil.SaveAttribute(loNode, "DisplayQuarter", DisplayQuarter)
        XMLUtil.SaveAttribute(loNode, "DisplaySeason", DisplaySeason)
        XMLUtil.SaveAttribute(loNode, "DisplayYear", DisplayYear)
        XMLUtil.SaveAttribute(loNode, "DisplayName", DisplayName)
        XMLUtil.SaveAttribute(loNode, "VolatilityCorridorOpeningAuction", VolatilityCorridorOpeningAuction)
        XMLUtil.SaveAttribute(loNode, "VolatilityCorridorIntradayAuction", VolatilityCorridorIntradayAuction)
        XMLUtil.SaveAttribute(loNode, "VolatilityCorridorClosingAuction", VolatilityCorridorClosingAuction)
        XMLUtil.SaveAttribute(loNode, "VolatilityCorridorContinuous", VolatilityCorridorContinuous)
        XMLUtil.SaveAttribute(loNode, "FirstTradeDate", FirstTradeDate)
        XMLUtil.SaveAttribute(loNode, "LastTradeDate", LastTradeDate)
        XMLUtil.SaveAttribute(loNode, "FirstNoticeDate", FirstNoticeDate)
        XMLUtil.SaveAttribute(loNode, "LastNoticeDate", LastNoticeDate)
        XMLUtil.SaveAttribute(loNode, "FirstDeliveryDate", FirstDeliveryDate)
        XMLUtil.SaveAttribute(loNode, "LastDeliveryDate", LastDeliveryDate)
        ' This is the last attribute written. Every attribute is set on loNode before the first
        ' group item is asked to write, so each item's AddMessageXML runs against a Symbol element
        ' whose attributes are already complete.
        XMLUtil.SaveAttribute(loNode, "ValuationDate", ValuationDate)

        ' Group children are appended in the fixed order of these loops: Events, FeedTypes,
        ' Underlyings, InstAttribs, Legs, LotTypes, SecurityAltIDs, Strikes, MarketSegments,
        ' SecurityClassifications, InstrumentParties, BlockDetails, TesTickRules, then UnderlyingSecurityAltIDs. Within
        ' a group, items are written in list order. Reordering the loops reorders the children
        ' under Symbol.
        For Each component As FIXEvent In Events
            ' Each item receives loNode, not poNode, so whatever it writes nests inside this
            ' Symbol element rather than beside it. Items are visited in the order the GroupList
            ' enumerates them, and the item's own AddMessageXML decides what it writes.
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXFeedType In FeedTypes
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXUnderlying In Underlyings
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXInstAttrib In InstAttribs
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXLeg In Legs
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXLotType In LotTypes
            component.AddMessageXML(loNode)
        Next

        ' This is the first of the two FIXSecurityAltID loops. Its items land before the Strikes
        ' children and well before those of UnderlyingSecurityAltIDs.
        For Each component As FIXSecurityAltID In SecurityAltIDs
            component.AddMessageXML(loNode)
        Next

        ' Strikes are written here, between SecurityAltIDs and MarketSegments, even though the
        ' field is declared near the top of the class.
        For Each component As FIXStrike In Strikes
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXMarketSegment In MarketSegments
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXSecurityClassification In SecurityClassifications
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXInstrumentParty In InstrumentParties
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXBlockDetails In BlockDetails
            component.AddMessageXML(loNode)
        Next

        For Each component As FIXTesTickRule In TesTickRules
            component.AddMessageXML(loNode)
        Next

        ' This loop uses the same item type, the same method and the same target element as the
        ' SecurityAltIDs loop. Nothing in this method tags the items with the list they came from.
        ' A reader of the XML can tell the two groups apart only by what
        ' FIXSecurityAltID.AddMessageXML itself writes, or by position, since these items always
        ' follow the TesTickRules children.
        For Each component As FIXSecurityAltID In UnderlyingSecurityAltIDs
            component.AddMessageXML(loNode)
        Next
    End Sub

    ''' <summary>
    ''' Builds a one-line summary from four fields only; no other field and no group item appears.
    ''' Fields still at their initial "" print as nothing after their label. For example, Symbol
    ''' "X1" with the other three untouched gives "Symbol: X1, CFICode: , PromptType: ,
    ''' MaturityDate: ". A field set to Nothing also formats as empty text rather than throwing.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Placeholders {0} to {3} map to Symbol, CFICode, PromptType and MaturityDate in that
        ' order. Adding a field to the summary means adding both a placeholder and an argument. A
        ' placeholder index with no matching argument makes String.Format throw FormatException.
        Return String.Format("Symbol: {0}, CFICode: {1}, PromptType: {2}, MaturityDate: {3}", Symbol, CFICode, PromptType, MaturityDate)
    End Function


End Class
