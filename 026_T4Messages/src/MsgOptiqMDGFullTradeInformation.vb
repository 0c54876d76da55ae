' Holds one full trade information message as a flat set of string fields and converts it between
' three forms: a tag-based ASCII text payload, tag-by-tag parsing of incoming values, and an XML
' element of attributes. Each representation lists the same fields, so InitMessageData,
' BuildMessageBytes, ParseTag and BuildMessageXML must be kept in step when a field is added or
' renamed. The text tag names used in BuildMessageBytes and ParseTag must match exactly for a
' built message to parse back into the same fields. Base-class data is handled first in every
' path: reset, header text and XML attributes all come from the base before this class adds its
' own fields.
Option Strict On
Option Explicit On

''' <summary>
''' Message type and category are fixed by the constructors, so every instance reports itself as
''' this message type in the Depth category.
''' </summary>
Public Class MsgOptiqMDGFullTradeInformation : Inherits MsgOptiqMDGApplicationBase
    ''' <summary>
    ''' Every field is kept as raw text with no numeric or date conversion, so values are written
    ''' out exactly as they were set or parsed.
    ''' </summary>
    Public RebroadcastIndicator As String
    Public EMM As String
    Public EventTime As String
    Public SymbolIndex As String
    Public TradingDateTime As String
    Public PublicationDateTime As String
    Public TradeType As String
    Public MiFIDInstrumentIDType As String
    Public MiFIDInstrumentID As String
    Public MiFIDExecutionID As String
    Public MiFIDPrice As String
    Public MiFIDQuantity As String
    Public MiFIDPriceNotation As String
    Public MiFIDCurrency As String
    Public MiFIDQtyInMeasurementUnitNotation As String
    Public MiFIDQuantityMeasurementUnit As String
    Public MiFIDNotionalAmount As String
    Public NotionalCurrency As String
    Public MiFIDClearingFlag As String
    Public MMTMarketMechanism As String
    Public MMTTradingMode As String
    Public MMTTransactionCategory As String
    Public MMTNegotiationIndicator As String
    Public MMTAgencyCrossTradeIndicator As String
    Public MMTModificationIndicator As String
    Public MMTBenchmarkIndicator As String
    Public MMTSpecialDividendIndicator As String
    Public MMTOffBookAutomatedIndicator As String
    Public MMTContributionToPrice As String
    Public MMTAlgorithmicIndicator As String
    Public MMTPublicationMode As String
    Public MMTPostTradeDeferral As String
    Public MMTDuplicativeIndicator As String
    Public TradeQualifier As String
    Public TransactionType As String
    Public EffectiveDateIndicator As String
    Public BlockTradeCode As String
    Public TradeReference As String
    Public OriginalReportTimestamp As String
    Public TransparencyIndicator As String
    Public CurrencyCoefficient As String
    Public PriceMultiplier As String
    Public PriceMultiplierDecimals As String
    Public Venue As String
    Public StartTimeVwap As String
    Public EndTimeVwap As String
    Public MiFIDEmissionAllowanceType As String
    Public MarketOfReferenceMIC As String
    Public EvaluatedPrice As String
    Public MessagePriceNotation As String
    Public TradeUniqueIdentifier As String
    Public MissingPrice As String
    ''' <summary>
    ''' This field's name drops the mMT prefix that its text tag and XML attribute carry, as do the
    ''' four fields after it.
    ''' </summary>
    Public PreTradeTransparencyWaiverRelatedtoSizeandScale As String
    Public PortfolioTransactionIndicator As String
    Public ContingentTransactionIndicator As String
    Public PublicationModeIlliquid As String
    Public PublicationModeSizeSpecific As String
    Public VenueofPublication As String
    Public PostTradeDeferralFlags As String

    ''' <summary>
    ''' Creates a message of this type with no source data, for filling in the fields and then
    ''' building its payload.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OptiqMDGFullTradeInformation, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Passes the version and raw payload bytes to the base class together with the same fixed type
    ''' and category as the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OptiqMDGFullTradeInformation, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Restores the initial state: after the base reset, every field of this class, plus the
    ''' base-declared MarketDataSequenceNumber, is set to sEmptyField.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' The base reset runs first so that the assignments below are the last ones applied to
        ' MarketDataSequenceNumber and to this class's fields.
        MyBase.InitMessageData()

        ' MarketDataSequenceNumber is declared outside this class but is reset, built, parsed and
        ' saved to XML here.
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        EMM = sEmptyField
        EventTime = sEmptyField
        SymbolIndex = sEmptyField
        TradingDateTime = sEmptyField
        PublicationDateTime = sEmptyField
        TradeType = sEmptyField
        MiFIDInstrumentIDType = sEmptyField
        MiFIDInstrumentID = sEmptyField
        MiFIDExecutionID = sEmptyField
        MiFIDPrice = sEmptyField
        MiFIDQuantity = sEmptyField
        MiFIDPriceNotation = sEmptyField
        MiFIDCurrency = sEmptyField
        MiFIDQtyInMeasurementUnitNotation = sEmptyField
        MiFIDQuantityMeasurementUnit = sEmptyField
        MiFIDNotionalAmount = sEmptyField
        NotionalCurrency = sEmptyField
        MiFIDClearingFlag = sEmptyField
        MMTMarketMechanism = sEmptyField
        MMTTradingMode = sEmptyField
        MMTTransactionCategory = sEmptyField
        MMTNegotiationIndicator = sEmptyField
        MMTAgencyCrossTradeIndicator = sEmptyField
        MMTModificationIndicator = sEmptyField
        MMTBenchmarkIndicator = sEmptyField
        MMTSpecialDividendIndicator = sEmptyField
        MMTOffBookAutomatedIndicator = sEmptyField
        MMTContributionToPrice = sEmptyField
        MMTAlgorithmicIndicator = sEmptyField
        MMTPublicationMode = sEmptyField
        MMTPostTradeDeferral = sEmptyField
        MMTDuplicativeIndicator = sEmptyField
        TradeQualifier = sEmptyField
        TransactionType = sEmptyField
        EffectiveDateIndicator = sEmptyField
        BlockTradeCode = sEmptyField
        TradeReference = sEmptyField
        OriginalReportTimestamp = sEmptyField
        TransparencyIndicator = sEmptyField
        CurrencyCoefficient = sEmptyField
        PriceMultiplier = sEmptyField
        PriceMultiplierDecimals = sEmptyField
        Venue = sEmptyField
        StartTimeVwap = sEmptyField
        EndTimeVwap = sEmptyField
        MiFIDEmissionAllowanceType = sEmptyField
        MarketOfReferenceMIC = sEmptyField
        EvaluatedPrice = sEmptyField
        MessagePriceNotation = sEmptyField
        TradeUniqueIdentifier = sEmptyField
        MissingPrice = sEmptyField
        PreTradeTransparencyWaiverRelatedtoSizeandScale = sEmptyField
        PortfolioTransactionIndicator = sEmptyField
        ContingentTransactionIndicator = sEmptyField
        PublicationModeIlliquid = sEmptyField
        PublicationModeSizeSpecific = sEmptyField
        VenueofPublication = sEmptyField
        PostTradeDeferralFlags = sEmptyField
    End Sub

    ''' <summary>
    ''' Build the message to be sent.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The payload is gathered as text and encoded to bytes only at the end.
        Dim sbData As New System.Text.StringBuilder

        ' The base portion is appended before any tag, so the header text always precedes this
        ' message's fields.
        sbData.Append(BaseBuildMessage)

        ' The order of these AddTag calls sets the order of tags in the output; ParseTag matches
        ' by name, so reordering does not affect parsing here.
        AddTag(sbData, "mDSeqNum", MarketDataSequenceNumber)
        AddTag(sbData, "rebroadcastIndicator", RebroadcastIndicator)
        AddTag(sbData, "eMM", EMM)
        AddTag(sbData, "eventTime", EventTime)
        ' The third argument True is passed for most tags; the first four tags, tradingDateTime,
        ' the MiFID instrument type, ID, execution ID, price, quantity and currency, the notional
        ' amount and venue omit it.
        AddTag(sbData, "symbolIndex", SymbolIndex, True)
        AddTag(sbData, "tradingDateTime", TradingDateTime)
        AddTag(sbData, "publicationDateTime", PublicationDateTime, True)
        AddTag(sbData, "tradeType", TradeType, True)
        AddTag(sbData, "mifidInstrumentIdType", MiFIDInstrumentIDType)
        AddTag(sbData, "mifidInstrumentID", MiFIDInstrumentID)
        AddTag(sbData, "mifidExecutionID", MiFIDExecutionID)
        AddTag(sbData, "mifidPrice", MiFIDPrice)
        AddTag(sbData, "mifidQuantity", MiFIDQuantity)
        AddTag(sbData, "mifidPriceNotation", MiFIDPriceNotation, True)
        AddTag(sbData, "mifidCurrency", MiFIDCurrency)
        ' The tag spelling here differs from the field name and must be repeated exactly in
        ' ParseTag for the value to round-trip.
        AddTag(sbData, "miFIDQtyinMsrmtUnitNotation", MiFIDQtyInMeasurementUnitNotation, True)
        AddTag(sbData, "mifidQuantityMeasurementUnit", MiFIDQuantityMeasurementUnit, True)
        AddTag(sbData, "miFIDNotionalAmount", MiFIDNotionalAmount)
        AddTag(sbData, "notionalCurrency", NotionalCurrency, True)
        AddTag(sbData, "miFIDClearingFlag", MiFIDClearingFlag, True)
        AddTag(sbData, "mMTMarketMechanism", MMTMarketMechanism, True)
        AddTag(sbData, "mMTTradingMode", MMTTradingMode, True)
        AddTag(sbData, "mMTTransactionCategory", MMTTransactionCategory, True)
        AddTag(sbData, "mMTNegotiationIndicator", MMTNegotiationIndicator, True)
        AddTag(sbData, "mMTAgencyCrossTradeIndicator", MMTAgencyCrossTradeIndicator, True)
        AddTag(sbData, "mMTModificationIndicator", MMTModificationIndicator, True)
        AddTag(sbData, "mMTBenchmarkIndicator", MMTBenchmarkIndicator, True)
        AddTag(sbData, "mMTSpecialDividendIndicator", MMTSpecialDividendIndicator, True)
        AddTag(sbData, "mMTOffBookAutomatedIndicator", MMTOffBookAutomatedIndicator, True)
        AddTag(sbData, "mMTContributiontoPrice", MMTContributionToPrice, True)
        AddTag(sbData, "mMTAlgorithmicIndicator", MMTAlgorithmicIndicator, True)
        AddTag(sbData, "mMTPublicationMode", MMTPublicationMode, True)
        AddTag(sbData, "mMTPostTradeDeferral", MMTPostTradeDeferral, True)
        AddTag(sbData, "mMTDuplicativeIndicator", MMTDuplicativeIndicator, True)
        AddTag(sbData, "tradeQualifier", TradeQualifier, True)
        AddTag(sbData, "transactionType", TransactionType, True)
        AddTag(sbData, "effectiveDateIndicator", EffectiveDateIndicator, True)
        AddTag(sbData, "blockTradeCode", BlockTradeCode, True)
        AddTag(sbData, "tradeReference", TradeReference, True)
        AddTag(sbData, "originalReportTimestamp", OriginalReportTimestamp, True)
        AddTag(sbData, "transparencyIndicator", TransparencyIndicator, True)
        AddTag(sbData, "currencyCoefficient", CurrencyCoefficient, True)
        AddTag(sbData, "priceMultiplier", PriceMultiplier, True)
        AddTag(sbData, "priceMultiplierDecimals", PriceMultiplierDecimals, True)
        AddTag(sbData, "venue", Venue)
        AddTag(sbData, "startTimeVwap", StartTimeVwap, True)
        AddTag(sbData, "endTimeVwap", EndTimeVwap, True)
        AddTag(sbData, "miFIDEmissionAllowanceType", MiFIDEmissionAllowanceType, True)
        AddTag(sbData, "marketOfReferenceMIC", MarketOfReferenceMIC, True)
        AddTag(sbData, "evaluatedPrice", EvaluatedPrice, True)
        AddTag(sbData, "messagePriceNotation", MessagePriceNotation, True)
        AddTag(sbData, "tradeUniqueIdentifier", TradeUniqueIdentifier, True)
        AddTag(sbData, "missingPrice", MissingPrice, True)
        ' From this tag on, names carry an mMT prefix that the field names lack; ParseTag uses the
        ' same prefixed names.
        AddTag(sbData, "mMTPreTradeTransparencyWaiverRelatedtoSizeandScale", PreTradeTransparencyWaiverRelatedtoSizeandScale, True)
        AddTag(sbData, "mMTPortfolioTransactionIndicator", PortfolioTransactionIndicator, True)
        AddTag(sbData, "mMTContingentTransactionIndicator", ContingentTransactionIndicator, True)
        AddTag(sbData, "mMTPublicationModeIlliquid", PublicationModeIlliquid, True)
        AddTag(sbData, "mMTPublicationModeSizeSpecific", PublicationModeSizeSpecific, True)
        AddTag(sbData, "venueofPublication", VenueofPublication, True)
        AddTag(sbData, "postTradeDeferralFlags", PostTradeDeferralFlags, True)

        ' ASCII encoding replaces any character outside the 7-bit range with a question mark, so
        ' non-ASCII field values do not survive into the byte payload.
        Return System.Text.Encoding.ASCII.GetBytes(sbData.ToString)
    End Function

    ''' <summary>
    ''' Stores one parsed value into its field by matching the tag name; piTag is used only in the
    ''' trace text for unexpected tags. Later values for the same name overwrite earlier ones.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean
        ' Each case label must be spelled exactly as in BuildMessageBytes, for example
        ' "miFIDQtyinMsrmtUnitNotation", or the value falls to Case Else.
        Select Case psTagName
            Case "mDSeqNum"
                MarketDataSequenceNumber = psValue
            Case "rebroadcastIndicator"
                RebroadcastIndicator = psValue
            Case "eMM"
                EMM = psValue
            Case "eventTime"
                EventTime = psValue
            Case "symbolIndex"
                SymbolIndex = psValue
            Case "tradingDateTime"
                TradingDateTime = psValue
            Case "publicationDateTime"
                PublicationDateTime = psValue
            Case "tradeType"
                TradeType = psValue
            Case "mifidInstrumentIdType"
                MiFIDInstrumentIDType = psValue
            Case "mifidInstrumentID"
                MiFIDInstrumentID = psValue
            Case "mifidExecutionID"
                MiFIDExecutionID = psValue
            Case "mifidPrice"
                MiFIDPrice = psValue
            Case "mifidQuantity"
                MiFIDQuantity = psValue
            Case "mifidPriceNotation"
                MiFIDPriceNotation = psValue
            Case "mifidCurrency"
                MiFIDCurrency = psValue
            Case "miFIDQtyinMsrmtUnitNotation"
                MiFIDQtyInMeasurementUnitNotation = psValue
            Case "mifidQuantityMeasurementUnit"
                MiFIDQuantityMeasurementUnit = psValue
            Case "miFIDNotionalAmount"
                MiFIDNotionalAmount = psValue
            Case "notionalCurrency"
                NotionalCurrency = psValue
            Case "miFIDClearingFlag"
                MiFIDClearingFlag = psValue
            Case "mMTMarketMechanism"
                MMTMarketMechanism = psValue
            Case "mMTTradingMode"
                MMTTradingMode = psValue
            Case "mMTTransactionCategory"
                MMTTransactionCategory = psValue
            Case "mMTNegotiationIndicator"
                MMTNegotiationIndicator = psValue
            Case "mMTAgencyCrossTradeIndicator"
                MMTAgencyCrossTradeIndicator = psValue
            Case "mMTModificationIndicator"
                MMTModificationIndicator = psValue
            Case "mMTBenchmarkIndicator"
                MMTBenchmarkIndicator = psValue
            Case "mMTSpecialDividendIndicator"
                MMTSpecialDividendIndicator = psValue
            Case "mMTOffBookAutomatedIndicator"
                MMTOffBookAutomatedIndicator = psValue
            Case "mMTContributiontoPrice"
                MMTContributionToPrice = psValue
            Case "mMTAlgorithmicIndicator"
                MMTAlgorithmicIndicator = psValue
            Case "mMTPublicationMode"
                MMTPublicationMode = psValue
            Case "mMTPostTradeDeferral"
                MMTPostTradeDeferral = psValue
            Case "mMTDuplicativeIndicator"
                MMTDuplicativeIndicator = psValue
            Case "tradeQualifier"
                TradeQualifier = psValue
            Case "transactionType"
                TransactionType = psValue
            Case "effectiveDateIndicator"
                EffectiveDateIndicator = psValue
            Case "blockTradeCode"
                BlockTradeCode = psValue
            Case "tradeReference"
                TradeReference = psValue
            Case "originalReportTimestamp"
                OriginalReportTimestamp = psValue
            Case "transparencyIndicator"
                TransparencyIndicator = psValue
            Case "currencyCoefficient"
                CurrencyCoefficient = psValue
            Case "priceMultiplier"
                PriceMultiplier = psValue
            Case "priceMultiplierDecimals"
                PriceMultiplierDecimals = psValue
            Case "venue"
                Venue = psValue
            Case "startTimeVwap"
                StartTimeVwap = psValue
            Case "endTimeVwap"
                EndTimeVwap = psValue
            Case "miFIDEmissionAllowanceType"
                MiFIDEmissionAllowanceType = psValue
            Case "marketOfReferenceMIC"
                MarketOfReferenceMIC = psValue
            Case "evaluatedPrice"
                EvaluatedPrice = psValue
            Case "messagePriceNotation"
                MessagePriceNotation = psValue
            ' NotUsedGroup1 is accepted and discarded, so it neither sets a field nor reaches the
            ' unexpected-tag trace below.
            Case "NotUsedGroup1"
            Case "tradeUniqueIdentifier"
                TradeUniqueIdentifier = psValue
            Case "missingPrice"
                MissingPrice = psValue
            Case "mMTPreTradeTransparencyWaiverRelatedtoSizeandScale"
                PreTradeTransparencyWaiverRelatedtoSizeandScale = psValue
            Case "mMTPortfolioTransactionIndicator"
                PortfolioTransactionIndicator = psValue
            Case "mMTContingentTransactionIndicator"
                ContingentTransactionIndicator = psValue
            Case "mMTPublicationModeIlliquid"
                PublicationModeIlliquid = psValue
            Case "mMTPublicationModeSizeSpecific"
                PublicationModeSizeSpecific = psValue
            Case "venueofPublication"
                VenueofPublication = psValue
            Case "postTradeDeferralFlags"
                PostTradeDeferralFlags = psValue
            Case Else
                ' Unknown tags with an empty or null value are ignored silently; only a non-empty
                ' value produces a trace.
                If Not String.IsNullOrEmpty(psValue) Then
                    ' The key text includes tag number and name but not the value, so the same
                    ' unknown tag seen with different values maps to the same key.
                    Dim sMsg As String = String.Format("MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}", piTag, psTagName)
                    ' EmailTraceOnce is called with Per.Day and the key above; the detailed text
                    ' passed alongside also carries the value.
                    Tracing.EmailTraceOnce(Per.Day, sMsg, "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
                End If
        End Select

        ' The result is True for every tag, known or not, so an unexpected tag never signals
        ' failure to the caller.
        Return True
    End Function

    ''' <summary>
    ''' Produces the XML form: a single root element named after the message type, carrying base
    ''' attributes followed by one attribute per field of this class.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDocument As New Xml.XmlDocument
        Dim xmlRoot As Xml.XmlNode
        Dim xmlLanguage As Xml.XmlNode

        ' The element name comes from MessageType.ToString, so it changes if that value's text
        ' changes.
        xmlRoot = xmlDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        ' The root is appended to the document before attributes are added, so attributes are
        ' created against a node already owned by xmlDocument.
        xmlDocument.AppendChild(xmlRoot)

        ' base class attributes
        SaveBaseAttributes(xmlRoot)

        ' child class attributes
        XMLUtil.SaveAttribute(xmlRoot, "MarketDataSequenceNumber", MarketDataSequenceNumber)
        ' Attribute names in this run use the PascalCase field names, not the text tag names, so
        ' the XML and text forms use different keys for the same field.
        XMLUtil.SaveAttribute(xmlRoot, "RebroadcastIndicator", RebroadcastIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "EMM", EMM)
        XMLUtil.SaveAttribute(xmlRoot, "EventTime", EventTime)
        XMLUtil.SaveAttribute(xmlRoot, "SymbolIndex", SymbolIndex)
        XMLUtil.SaveAttribute(xmlRoot, "TradingDateTime", TradingDateTime)
        XMLUtil.SaveAttribute(xmlRoot, "PublicationDateTime", PublicationDateTime)
        XMLUtil.SaveAttribute(xmlRoot, "TradeType", TradeType)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDInstrumentIDType", MiFIDInstrumentIDType)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDInstrumentID", MiFIDInstrumentID)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDExecutionID", MiFIDExecutionID)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDPrice", MiFIDPrice)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDQuantity", MiFIDQuantity)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDPriceNotation", MiFIDPriceNotation)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDCurrency", MiFIDCurrency)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDQtyInMeasurementUnitNotation", MiFIDQtyInMeasurementUnitNotation)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDQuantityMeasurementUnit", MiFIDQuantityMeasurementUnit)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDNotionalAmount", MiFIDNotionalAmount)
        XMLUtil.SaveAttribute(xmlRoot, "NotionalCurrency", NotionalCurrency)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDClearingFlag", MiFIDClearingFlag)
        XMLUtil.SaveAttribute(xmlRoot, "MMTMarketMechanism", MMTMarketMechanism)
        XMLUtil.SaveAttribute(xmlRoot, "MMTTradingMode", MMTTradingMode)
        XMLUtil.SaveAttribute(xmlRoot, "MMTTransactionCategory", MMTTransactionCategory)
        XMLUtil.SaveAttribute(xmlRoot, "MMTNegotiationIndicator", MMTNegotiationIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "MMTAgencyCrossTradeIndicator", MMTAgencyCrossTradeIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "MMTModificationIndicator", MMTModificationIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "MMTBenchmarkIndicator", MMTBenchmarkIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "MMTSpecialDividendIndicator", MMTSpecialDividendIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "MMTOffBookAutomatedIndicator", MMTOffBookAutomatedIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "MMTContributionToPrice", MMTContributionToPrice)
        XMLUtil.SaveAttribute(xmlRoot, "MMTAlgorithmicIndicator", MMTAlgorithmicIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "MMTPublicationMode", MMTPublicationMode)
        XMLUtil.SaveAttribute(xmlRoot, "MMTPostTradeDeferral", MMTPostTradeDeferral)
        XMLUtil.SaveAttribute(xmlRoot, "MMTDuplicativeIndicator", MMTDuplicativeIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "TradeQualifier", TradeQualifier)
        XMLUtil.SaveAttribute(xmlRoot, "TransactionType", TransactionType)
        XMLUtil.SaveAttribute(xmlRoot, "EffectiveDateIndicator", EffectiveDateIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "BlockTradeCode", BlockTradeCode)
        XMLUtil.SaveAttribute(xmlRoot, "TradeReference", TradeReference)
        XMLUtil.SaveAttribute(xmlRoot, "OriginalReportTimestamp", OriginalReportTimestamp)
        XMLUtil.SaveAttribute(xmlRoot, "TransparencyIndicator", TransparencyIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "CurrencyCoefficient", CurrencyCoefficient)
        XMLUtil.SaveAttribute(xmlRoot, "PriceMultiplier", PriceMultiplier)
        XMLUtil.SaveAttribute(xmlRoot, "PriceMultiplierDecimals", PriceMultiplierDecimals)
        XMLUtil.SaveAttribute(xmlRoot, "Venue", Venue)
        XMLUtil.SaveAttribute(xmlRoot, "StartTimeVwap", StartTimeVwap)
        XMLUtil.SaveAttribute(xmlRoot, "EndTimeVwap", EndTimeVwap)
        XMLUtil.SaveAttribute(xmlRoot, "MiFIDEmissionAllowanceType", MiFIDEmissionAllowanceType)
        XMLUtil.SaveAttribute(xmlRoot, "MarketOfReferenceMIC", MarketOfReferenceMIC)
        XMLUtil.SaveAttribute(xmlRoot, "EvaluatedPrice", EvaluatedPrice)
        XMLUtil.SaveAttribute(xmlRoot, "MessagePriceNotation", MessagePriceNotation)
        ' From here on, attribute names switch to the text-tag spelling, with a lowercase first
        ' letter and the mMT prefix where the tag has it, so XML consumers must use these exact
        ' names.
        XMLUtil.SaveAttribute(xmlRoot, "tradeUniqueIdentifier", TradeUniqueIdentifier)
        XMLUtil.SaveAttribute(xmlRoot, "missingPrice", MissingPrice)
        XMLUtil.SaveAttribute(xmlRoot, "mMTPreTradeTransparencyWaiverRelatedtoSizeandScale", PreTradeTransparencyWaiverRelatedtoSizeandScale)
        XMLUtil.SaveAttribute(xmlRoot, "mMTPortfolioTransactionIndicator", PortfolioTransactionIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "mMTContingentTransactionIndicator", ContingentTransactionIndicator)
        XMLUtil.SaveAttribute(xmlRoot, "mMTPublicationModeIlliquid", PublicationModeIlliquid)
        XMLUtil.SaveAttribute(xmlRoot, "mMTPublicationModeSizeSpecific", PublicationModeSizeSpecific)
        XMLUtil.SaveAttribute(xmlRoot, "venueofPublication", VenueofPublication)
        XMLUtil.SaveAttribute(xmlRoot, "postTradeDeferralFlags", PostTradeDeferralFlags)

        ' An empty NotUsedGroup1 child element is appended after all attributes, mirroring the
        ' group name that ParseTag accepts and discards.
        xmlLanguage = xmlDocument.CreateNode(Xml.XmlNodeType.Element, "NotUsedGroup1", "")
        xmlRoot.AppendChild(xmlLanguage)

        ' OuterXml of the root element is returned rather than of the document, so the result is
        ' just the element with its attributes and child, with no XML declaration.
        Return xmlRoot.OuterXml
    End Function
End Class
