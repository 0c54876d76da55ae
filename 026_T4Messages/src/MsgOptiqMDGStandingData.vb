' Holds one standing-data message for an instrument as plain strings and converts it between three
' forms: a tag/value byte stream, parsing tag by tag, and an XML element. InitMessageData resets
' every field and the pattern list. ParseTag fills them one tag at a time, BuildMessageBytes
' writes them back after the base part as ASCII bytes, and BuildMessageXML renders them as root
' attributes with one child element per pattern. Repeating pattern groups live in the Patterns
' list: on parsing, each eMM tag opens a new group and the pattern tags that follow fill the
' newest one. No value is converted or validated here; text passes through unchanged in every
' direction.
Option Explicit On
Option Strict On

Imports System.Text
Imports System.Xml
Imports T4.Configuration

<Obsolete("Not needed after MDG segment change goes live near end of April, 2019")>
Public Class MsgOptiqMDGStandingData
    Inherits MsgOptiqMDGApplicationBase

    ''' <summary>
    ''' One repeating pattern group of the message. Its fields start as the literal "nul" rather
    ''' than the message's sEmptyField marker. A group that lacks some of its tags keeps "nul" in
    ''' those fields, and both builders output that text as is.
    ''' </summary>
    Public Class Pattern

        Public EMM As String = "nul"
        Public PatternID As String = "nul"
        Public TickSizeIndexID As String = "nul"
        Public MarketModel As String = "nul"
        Public FixPriceTick As String = "nul"

    End Class

    ''' <summary>
    ''' Each field below holds the raw text of its tag. ParseTag stores it unchanged and both
    ''' builders write it back unchanged, so numeric and date values are never checked or converted
    ''' in this class.
    ''' </summary>
    Public RebroadcastIndicator As String
    Public SymbolIndex As String
    Public OptiqSegment As String
    Public PartitionID As String
    Public FullInstrumentName As String
    Public InstrumentName As String
    Public InstrumentTradingCode As String
    Public InstrumentGroupCode As String
    Public ISINCode As String
    Public PriceIndexLevelDecimals As String
    Public QuantityDecimals As String
    Public AmountDecimals As String
    Public RatioMultiplierDecimals As String
    Public CFI As String
    Public InstrumentEventDate As String
    Public StrikePrice As String
    Public DarkEligibility As String
    Public DarkLISThreshold As String
    Public DarkMinimumQuantity As String
    Public DateOfLastTrade As String
    Public DepositaryList As String
    Public MainDepositary As String
    Public FirstSettlementDate As String
    Public GuaranteeIndicator As String
    Public ICB As String
    Public IssuingCountry As String
    Public LastAdjustedClosingPrice As String
    Public LotSize As String
    Public MaturityDate As String
    Public MaximumDecimalsInQuantity As String
    Public MIC As String
    Public MICList As String
    Public CountryOfExchange As String
    Public Mnemonic As String
    Public UnderlyingMIC As String
    Public UnderlyingISINCode As String
    Public TradingCurrency As String
    Public CurrencyCoefficient As String
    Public TradingCurrencyIndicator As String
    Public StrikeCurrencyIndicator As String
    Public NumberInstrumentCirculating As String
    Public ParValue As String
    Public QuantityNotation As String
    Public InstrumentUnitExpression As String
    Public SettlementDelay As String
    Public StrikeCurrency As String
    Public TaxCode As String
    Public TypeOfCorporateEvent As String
    Public TypeOfMarketAdmission As String
    Public RepoIndicator As String
    Public IssuePrice As String
    Public NominalCurrency As String

    ''' <summary>
    ''' Pattern groups in arrival order. It is created by InitMessageData, and ParseTag,
    ''' BuildMessageBytes and BuildMessageXML all use it without a null check, so it must exist
    ''' before any of them runs.
    ''' </summary>
    Public Patterns As List(Of Pattern)

    ''' <summary>
    ''' Passes only the message type and the Depth category to the base; the public fields are there
    ''' to be filled before the message is built.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OptiqMDGStandingData, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Passes the version and the raw bytes to the base, together with the same type and category
    ''' that the parameterless constructor uses.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.OptiqMDGStandingData, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base reset first, then sets every field declared here to sEmptyField. It also
    ''' replaces Patterns with a new empty list, so groups from earlier data are dropped rather than
    ''' added to.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' MarketDataSequenceNumber is inherited, but it is reset here because this class reads and
        ' writes it under the mDSeqNum tag.
        Me.MarketDataSequenceNumber = sEmptyField
        Me.RebroadcastIndicator = sEmptyField
        Me.SymbolIndex = sEmptyField
        Me.OptiqSegment = sEmptyField
        Me.PartitionID = sEmptyField
        Me.FullInstrumentName = sEmptyField
        Me.InstrumentName = sEmptyField
        Me.InstrumentTradingCode = sEmptyField
        Me.InstrumentGroupCode = sEmptyField
        Me.ISINCode = sEmptyField
        Me.PriceIndexLevelDecimals = sEmptyField
        Me.QuantityDecimals = sEmptyField
        Me.AmountDecimals = sEmptyField
        Me.RatioMultiplierDecimals = sEmptyField
        Me.CFI = sEmptyField
        Me.InstrumentEventDate = sEmptyField
        Me.StrikePrice = sEmptyField
        Me.DarkEligibility = sEmptyField
        Me.DarkLISThreshold = sEmptyField
        Me.DarkMinimumQuantity = sEmptyField
        Me.DateOfLastTrade = sEmptyField
        Me.DepositaryList = sEmptyField
        Me.MainDepositary = sEmptyField
        Me.FirstSettlementDate = sEmptyField
        Me.GuaranteeIndicator = sEmptyField
        Me.ICB = sEmptyField
        Me.IssuingCountry = sEmptyField
        Me.LastAdjustedClosingPrice = sEmptyField
        Me.LotSize = sEmptyField
        Me.MaturityDate = sEmptyField
        Me.MaximumDecimalsInQuantity = sEmptyField
        Me.MIC = sEmptyField
        Me.MICList = sEmptyField
        Me.CountryOfExchange = sEmptyField
        Me.Mnemonic = sEmptyField
        Me.UnderlyingMIC = sEmptyField
        Me.UnderlyingISINCode = sEmptyField
        Me.TradingCurrency = sEmptyField
        Me.CurrencyCoefficient = sEmptyField
        Me.TradingCurrencyIndicator = sEmptyField
        Me.StrikeCurrencyIndicator = sEmptyField
        Me.NumberInstrumentCirculating = sEmptyField
        Me.ParValue = sEmptyField
        Me.QuantityNotation = sEmptyField
        Me.InstrumentUnitExpression = sEmptyField
        Me.SettlementDelay = sEmptyField
        Me.StrikeCurrency = sEmptyField
        Me.TaxCode = sEmptyField
        Me.TypeOfCorporateEvent = sEmptyField
        Me.TypeOfMarketAdmission = sEmptyField
        Me.RepoIndicator = sEmptyField
        Me.IssuePrice = sEmptyField
        Me.NominalCurrency = sEmptyField
        Me.Patterns = New List(Of Pattern)()
    End Sub

    ''' <summary>
    ''' Writes the base part first, then each field as a tag in a fixed order, then the pattern
    ''' groups. Some tag names differ from the field names: priceDecimals for
    ''' PriceIndexLevelDecimals, ratioDecimals for RatioMultiplierDecimals, darkMinQuantity for
    ''' DarkMinimumQuantity and instUnitExp for InstrumentUnitExpression. Each name must stay
    ''' identical to its Case label in ParseTag, or a built message would not parse back into the
    ''' same field.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loSB As New StringBuilder()

        loSB.Append(MyBase.BaseBuildMessage)

        ' The order of these calls sets the order of the tags in the output. ParseTag accepts the
        ' non-pattern tags in any order, so only the pattern block depends on sequence.
        Me.AddTag(loSB, "mDSeqNum", Me.MarketDataSequenceNumber)
        Me.AddTag(loSB, "rebroadcastIndicator", Me.RebroadcastIndicator)
        Me.AddTag(loSB, "symbolIndex", Me.SymbolIndex)
        Me.AddTag(loSB, "optiqSegment", Me.OptiqSegment)
        Me.AddTag(loSB, "partitionID", Me.PartitionID)
        Me.AddTag(loSB, "fullInstrumentName", Me.FullInstrumentName, True)
        Me.AddTag(loSB, "instrumentName", Me.InstrumentName)
        Me.AddTag(loSB, "instrumentTradingCode", Me.InstrumentTradingCode, True)
        Me.AddTag(loSB, "instrumentGroupCode", Me.InstrumentGroupCode, True)
        Me.AddTag(loSB, "iSINCode", Me.ISINCode)
        Me.AddTag(loSB, "priceDecimals", Me.PriceIndexLevelDecimals)
        Me.AddTag(loSB, "quantityDecimals", Me.QuantityDecimals, True)
        Me.AddTag(loSB, "amountDecimals", Me.AmountDecimals, True)
        Me.AddTag(loSB, "ratioDecimals", Me.RatioMultiplierDecimals)
        Me.AddTag(loSB, "cFI", Me.CFI)
        Me.AddTag(loSB, "instrumentEventDate", Me.InstrumentEventDate)
        Me.AddTag(loSB, "strikePrice", Me.StrikePrice, True)
        Me.AddTag(loSB, "darkEligibility", Me.DarkEligibility, True)
        Me.AddTag(loSB, "darkLISThreshold", Me.DarkLISThreshold, True)
        Me.AddTag(loSB, "darkMinQuantity", Me.DarkMinimumQuantity, True)
        Me.AddTag(loSB, "dateOfLastTrade", Me.DateOfLastTrade, True)
        Me.AddTag(loSB, "depositaryList", Me.DepositaryList, True)
        Me.AddTag(loSB, "mainDepositary", Me.MainDepositary, True)
        Me.AddTag(loSB, "firstSettlementDate", Me.FirstSettlementDate, True)
        Me.AddTag(loSB, "guaranteeIndicator", Me.GuaranteeIndicator, True)
        Me.AddTag(loSB, "iCB", Me.ICB, True)
        Me.AddTag(loSB, "issuingCountry", Me.IssuingCountry, True)
        Me.AddTag(loSB, "lastAdjustedClosingPrice", Me.LastAdjustedClosingPrice, True)
        Me.AddTag(loSB, "lotSize", Me.LotSize, True)
        Me.AddTag(loSB, "maturityDate", Me.MaturityDate, True)
        Me.AddTag(loSB, "maximumDecimalsInQuantity", Me.MaximumDecimalsInQuantity, True)
        Me.AddTag(loSB, "mIC", Me.MIC)
        Me.AddTag(loSB, "mICList", Me.MICList, True)
        Me.AddTag(loSB, "countryOfExchange", Me.CountryOfExchange, True)
        Me.AddTag(loSB, "mnemonic", Me.Mnemonic, True)
        Me.AddTag(loSB, "underlyingMIC", Me.UnderlyingMIC, True)
        Me.AddTag(loSB, "underlyingISINCode", Me.UnderlyingISINCode, True)
        Me.AddTag(loSB, "tradingCurrency", Me.TradingCurrency, True)
        Me.AddTag(loSB, "currencyCoefficient", Me.CurrencyCoefficient, True)
        Me.AddTag(loSB, "tradingCurrencyIndicator", Me.TradingCurrencyIndicator, True)
        Me.AddTag(loSB, "strikeCurrencyIndicator", Me.StrikeCurrencyIndicator, True)
        Me.AddTag(loSB, "numberInstrumentCirculating", Me.NumberInstrumentCirculating, True)
        Me.AddTag(loSB, "parValue", Me.ParValue, True)
        Me.AddTag(loSB, "quantityNotation", Me.QuantityNotation, True)
        Me.AddTag(loSB, "instUnitExp", Me.InstrumentUnitExpression, True)
        Me.AddTag(loSB, "settlementDelay", Me.SettlementDelay, True)
        Me.AddTag(loSB, "strikeCurrency", Me.StrikeCurrency, True)
        Me.AddTag(loSB, "taxCode", Me.TaxCode, True)
        Me.AddTag(loSB, "typeOfCorporateEvent", Me.TypeOfCorporateEvent, True)
        Me.AddTag(loSB, "typeOfMarketAdmission", Me.TypeOfMarketAdmission, True)
        Me.AddTag(loSB, "repoIndicator", Me.RepoIndicator, True)
        Me.AddTag(loSB, "issuePrice", Me.IssuePrice, True)
        Me.AddTag(loSB, "nominalCurrency", Me.NominalCurrency, True)

        ' With no patterns, the whole group is left out, including its count tag. Otherwise the
        ' count comes first and each group follows with eMM leading. For two patterns that gives
        ' EMMPatternRep=2, then eMM, patternID, tickSizeIndexID, marketModel and fixPriceTick
        ' twice. eMM must lead each group because ParseTag opens a new group only on that tag.
        If Me.Patterns.Count > 0 Then
            Me.AddTag(loSB, "EMMPatternRep", CStr(Me.Patterns.Count))

            For Each loEMM As Pattern In Me.Patterns
                Me.AddTag(loSB, "eMM", loEMM.EMM)
                Me.AddTag(loSB, "patternID", loEMM.PatternID, True)
                Me.AddTag(loSB, "tickSizeIndexID", loEMM.TickSizeIndexID, True)
                Me.AddTag(loSB, "marketModel", loEMM.MarketModel, True)
                Me.AddTag(loSB, "fixPriceTick", loEMM.FixPriceTick, True)
            Next
        End If

        ' Encoding.ASCII replaces each character outside the ASCII range with a question mark.
        ' Such text in any field, for example an accented letter in FullInstrumentName, therefore
        ' comes back altered after building and parsing again.
        Return Encoding.ASCII.GetBytes(loSB.ToString())
    End Function

    ''' <summary>
    ''' Receives one tag at a time and matches on the tag name only; piTag is used just for
    ''' reporting. Each known name overwrites its field, so a repeated tag keeps its last value.
    ''' Returns True on every path, including for unknown tags.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean
        Select Case psTagName
            Case "mDSeqNum"
                Me.MarketDataSequenceNumber = psValue
            Case "rebroadcastIndicator"
                Me.RebroadcastIndicator = psValue
            Case "symbolIndex"
                Me.SymbolIndex = psValue
            Case "optiqSegment"
                Me.OptiqSegment = psValue
            Case "partitionID"
                Me.PartitionID = psValue
            Case "fullInstrumentName"
                Me.FullInstrumentName = psValue
            Case "instrumentName"
                Me.InstrumentName = psValue
            Case "instrumentTradingCode"
                Me.InstrumentTradingCode = psValue
            Case "instrumentGroupCode"
                Me.InstrumentGroupCode = psValue
            Case "iSINCode"
                Me.ISINCode = psValue
            Case "priceDecimals"
                Me.PriceIndexLevelDecimals = psValue
            Case "quantityDecimals"
                Me.QuantityDecimals = psValue
            Case "amountDecimals"
                Me.AmountDecimals = psValue
            Case "ratioDecimals"
                Me.RatioMultiplierDecimals = psValue
            Case "cFI"
                Me.CFI = psValue
            Case "instrumentEventDate"
                Me.InstrumentEventDate = psValue
            Case "strikePrice"
                Me.StrikePrice = psValue
            Case "darkEligibility"
                Me.DarkEligibility = psValue
            Case "darkLISThreshold"
                Me.DarkLISThreshold = psValue
            Case "darkMinQuantity"
                Me.DarkMinimumQuantity = psValue
            Case "dateOfLastTrade"
                Me.DateOfLastTrade = psValue
            Case "depositaryList"
                Me.DepositaryList = psValue
            Case "mainDepositary"
                Me.MainDepositary = psValue
            Case "firstSettlementDate"
                Me.FirstSettlementDate = psValue
            Case "guaranteeIndicator"
                Me.GuaranteeIndicator = psValue
            Case "iCB"
                Me.ICB = psValue
            Case "issuingCountry"
                Me.IssuingCountry = psValue
            Case "lastAdjustedClosingPrice"
                Me.LastAdjustedClosingPrice = psValue
            Case "lotSize"
                Me.LotSize = psValue
            Case "maturityDate"
                Me.MaturityDate = psValue
            Case "maximumDecimalsInQuantity"
                Me.MaximumDecimalsInQuantity = psValue
            Case "mIC"
                Me.MIC = psValue
            Case "mICList"
                Me.MICList = psValue
            Case "countryOfExchange"
                Me.CountryOfExchange = psValue
            Case "mnemonic"
                Me.Mnemonic = psValue
            Case "underlyingMIC"
                Me.UnderlyingMIC = psValue
            Case "underlyingISINCode"
                Me.UnderlyingISINCode = psValue
            Case "tradingCurrency"
                Me.TradingCurrency = psValue
            Case "currencyCoefficient"
                Me.CurrencyCoefficient = psValue
            Case "tradingCurrencyIndicator"
                Me.TradingCurrencyIndicator = psValue
            Case "strikeCurrencyIndicator"
                Me.StrikeCurrencyIndicator = psValue
            Case "numberInstrumentCirculating"
                Me.NumberInstrumentCirculating = psValue
            Case "parValue"
                Me.ParValue = psValue
            Case "quantityNotation"
                Me.QuantityNotation = psValue
            Case "instUnitExp"
                Me.InstrumentUnitExpression = psValue
            Case "settlementDelay"
                Me.SettlementDelay = psValue
            Case "strikeCurrency"
                Me.StrikeCurrency = psValue
            Case "taxCode"
                Me.TaxCode = psValue
            Case "typeOfCorporateEvent"
                Me.TypeOfCorporateEvent = psValue
            Case "typeOfMarketAdmission"
                Me.TypeOfMarketAdmission = psValue
            Case "repoIndicator"
                Me.RepoIndicator = psValue
            Case "issuePrice"
                Me.IssuePrice = psValue
            Case "nominalCurrency"
                Me.NominalCurrency = psValue
            ' The announced count is accepted but not used. The list grows by one per eMM tag,
            ' whatever count was sent.
            Case "EMMPatternRep"
            ' Each eMM opens a new group. For example, the tags eMM=A, patternID=1, eMM=B,
            ' marketModel=C give two groups. The first has PatternID 1, and the second still has
            ' PatternID "nul".
            Case "eMM"
                Me.Patterns.Add(New Pattern())
                Me.Patterns(Me.Patterns.Count - 1).EMM = psValue
            ' Writes into the newest group, so an eMM tag must come first. While the list is still
            ' empty the index is -1, and List indexing throws ArgumentOutOfRangeException; the
            ' same holds for the three tags below.
            Case "patternID"
                Me.Patterns(Me.Patterns.Count - 1).PatternID = psValue
            Case "tickSizeIndexID"
                Me.Patterns(Me.Patterns.Count - 1).TickSizeIndexID = psValue
            Case "marketModel"
                Me.Patterns(Me.Patterns.Count - 1).MarketModel = psValue
            Case "fixPriceTick"
                Me.Patterns(Me.Patterns.Count - 1).FixPriceTick = psValue
            ' Unknown tags with an empty or null value are dropped without notice. Others are
            ' reported through Tracing.EmailTraceOnce with Per.Day. Its key string holds only the
            ' tag number and name, while the message text also carries the value.
            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGStandingData.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGStandingData.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
                End If
        End Select

        Return True
    End Function


    ''' <summary>
    ''' Builds one root element named from MessageType.ToString() and fills it with the base
    ''' attributes, then one attribute per field. The attributes use the field names, not the tag
    ''' names of the byte form. Returns the root's OuterXml, which holds only that element and no
    ''' XML declaration.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xDoc As New XmlDocument
        Dim xRoot As XmlNode = xDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        xDoc.AppendChild(xRoot)
        ' The base attributes are saved before the field attributes, so they come first on the
        ' root element.
        MyBase.SaveBaseAttributes(xRoot)
        XMLUtil.SaveAttribute(xRoot, "MarketDataSequenceNumber", Me.MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(xRoot, "RebroadcastIndicator", Me.RebroadcastIndicator)
        XMLUtil.SaveAttribute(xRoot, "SymbolIndex", Me.SymbolIndex)
        XMLUtil.SaveAttribute(xRoot, "OptiqSegment", Me.OptiqSegment)
        XMLUtil.SaveAttribute(xRoot, "PartitionID", Me.PartitionID)
        XMLUtil.SaveAttribute(xRoot, "FullInstrumentName", Me.FullInstrumentName)
        XMLUtil.SaveAttribute(xRoot, "InstrumentName", Me.InstrumentName)
        XMLUtil.SaveAttribute(xRoot, "InstrumentTradingCode", Me.InstrumentTradingCode)
        XMLUtil.SaveAttribute(xRoot, "InstrumentGroupCode", Me.InstrumentGroupCode)
        XMLUtil.SaveAttribute(xRoot, "ISINCode", Me.ISINCode)
        XMLUtil.SaveAttribute(xRoot, "PriceIndexLevelDecimals", Me.PriceIndexLevelDecimals)
        XMLUtil.SaveAttribute(xRoot, "QuantityDecimals", Me.QuantityDecimals)
        XMLUtil.SaveAttribute(xRoot, "AmountDecimals", Me.AmountDecimals)
        XMLUtil.SaveAttribute(xRoot, "RatioMultiplierDecimals", Me.RatioMultiplierDecimals)
        XMLUtil.SaveAttribute(xRoot, "CFI", Me.CFI)
        XMLUtil.SaveAttribute(xRoot, "InstrumentEventDate", Me.InstrumentEventDate)
        XMLUtil.SaveAttribute(xRoot, "StrikePrice", Me.StrikePrice)
        XMLUtil.SaveAttribute(xRoot, "DarkEligibility", Me.DarkEligibility)
        XMLUtil.SaveAttribute(xRoot, "DarkLISThreshold", Me.DarkLISThreshold)
        XMLUtil.SaveAttribute(xRoot, "DarkMinimumQuantity", Me.DarkMinimumQuantity)
        XMLUtil.SaveAttribute(xRoot, "DateOfLastTrade", Me.DateOfLastTrade)
        XMLUtil.SaveAttribute(xRoot, "DepositaryList", Me.DepositaryList)
        XMLUtil.SaveAttribute(xRoot, "MainDepositary", Me.MainDepositary)
        XMLUtil.SaveAttribute(xRoot, "FirstSettlementDate", Me.FirstSettlementDate)
        XMLUtil.SaveAttribute(xRoot, "GuaranteeIndicator", Me.GuaranteeIndicator)
        XMLUtil.SaveAttribute(xRoot, "ICB", Me.ICB)
        XMLUtil.SaveAttribute(xRoot, "IssuingCountry", Me.IssuingCountry)
        XMLUtil.SaveAttribute(xRoot, "LastAdjustedClosingPrice", Me.LastAdjustedClosingPrice)
        XMLUtil.SaveAttribute(xRoot, "LotSize", Me.LotSize)
        XMLUtil.SaveAttribute(xRoot, "MaturityDate", Me.MaturityDate)
        XMLUtil.SaveAttribute(xRoot, "MaximumDecimalsInQuantity", Me.MaximumDecimalsInQuantity)
        XMLUtil.SaveAttribute(xRoot, "MIC", Me.MIC)
        XMLUtil.SaveAttribute(xRoot, "MICList", Me.MICList)
        XMLUtil.SaveAttribute(xRoot, "CountryOfExchange", Me.CountryOfExchange)
        XMLUtil.SaveAttribute(xRoot, "Mnemonic", Me.Mnemonic)
        XMLUtil.SaveAttribute(xRoot, "UnderlyingMIC", Me.UnderlyingMIC)
        XMLUtil.SaveAttribute(xRoot, "UnderlyingISINCode", Me.UnderlyingISINCode)
        XMLUtil.SaveAttribute(xRoot, "TradingCurrency", Me.TradingCurrency)
        XMLUtil.SaveAttribute(xRoot, "CurrencyCoefficient", Me.CurrencyCoefficient)
        XMLUtil.SaveAttribute(xRoot, "TradingCurrencyIndicator", Me.TradingCurrencyIndicator)
        XMLUtil.SaveAttribute(xRoot, "StrikeCurrencyIndicator", Me.StrikeCurrencyIndicator)
        XMLUtil.SaveAttribute(xRoot, "NumberInstrumentCirculating", Me.NumberInstrumentCirculating)
        XMLUtil.SaveAttribute(xRoot, "ParValue", Me.ParValue)
        XMLUtil.SaveAttribute(xRoot, "QuantityNotation", Me.QuantityNotation)
        XMLUtil.SaveAttribute(xRoot, "InstrumentUnitExpression", Me.InstrumentUnitExpression)
        XMLUtil.SaveAttribute(xRoot, "SettlementDelay", Me.SettlementDelay)
        XMLUtil.SaveAttribute(xRoot, "StrikeCurrency", Me.StrikeCurrency)
        XMLUtil.SaveAttribute(xRoot, "TaxCode", Me.TaxCode)
        XMLUtil.SaveAttribute(xRoot, "TypeOfCorporateEvent", Me.TypeOfCorporateEvent)
        XMLUtil.SaveAttribute(xRoot, "TypeOfMarketAdmission", Me.TypeOfMarketAdmission)
        XMLUtil.SaveAttribute(xRoot, "RepoIndicator", Me.RepoIndicator)
        XMLUtil.SaveAttribute(xRoot, "IssuePrice", Me.IssuePrice)
        XMLUtil.SaveAttribute(xRoot, "NominalCurrency", Me.NominalCurrency)

        ' Each group becomes a child Pattern element, in list order. Unlike BuildMessageBytes, no
        ' count is written, and with an empty list the root simply has no child elements.
        For Each loEMM As Pattern In Me.Patterns
            Dim xEMM As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "Pattern", "")

            xRoot.AppendChild(xEMM)

            XMLUtil.SaveAttribute(xEMM, "EMM", loEMM.EMM)
            XMLUtil.SaveAttribute(xEMM, "PatternID", loEMM.PatternID)
            XMLUtil.SaveAttribute(xEMM, "TickSizeIndexID", loEMM.TickSizeIndexID)
            XMLUtil.SaveAttribute(xEMM, "MarketModel", loEMM.MarketModel)
            XMLUtil.SaveAttribute(xEMM, "FixPriceTick", loEMM.FixPriceTick)
        Next

        Return xRoot.OuterXml
    End Function
End Class
