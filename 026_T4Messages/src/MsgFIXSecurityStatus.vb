' Carries one security status message as raw strings and repeating groups, and converts it in both
' directions between tag=value text and XML. The base class supplies the message type, the
' category, the version and a shared header part. BuildMessageBytes appends that header part and
' then a body whose tags and their order are chosen by MessageVersion, so the same object gives a
' different wire form per venue. ParseTag gets one tag at a time, offers it to the base class
' first, and then stores it in a scalar field, appends it to Symbols, or writes it into the group
' entry that GetActive returns. BuildMessageXML ignores the version and writes every field and
' group entry.
Imports System.Text
Imports System.Collections.Specialized
Imports System.Xml

Imports T4.Messages.FIXUtil

''' <summary>
''' Fields are public and hold text exactly as received or assigned, so prices, dates and flags are
''' never checked or converted here. Any numeric meaning is left to the code that reads them.
''' </summary>
Public Class MsgFIXSecurityStatus
    Inherits MsgFIXBase
    ''' <summary>
    ''' Every tag 55 seen while parsing is appended, so a message with repeated symbols keeps all of
    ''' them in arrival order. ICE and CME write all of them back, while LME, NADEX and CBOE write
    ''' only the first. An empty collection writes no tag 55.
    ''' </summary>
    Public Symbols As StringCollection

    ''' <summary>
    ''' Scalar fields shared by all venue layouts. Each venue's branch in BuildMessageBytes writes
    ''' only its own subset. Fields set for another venue are kept in the object and appear in the
    ''' XML, but they are not sent on the wire.
    ''' </summary>
    Public SecurityTradingStatus, _
    SecurityID, _
    SecurityIDSource, _
    HighPx, _
    LowPx, _
    HaltReason, _
    SecurityTradingEvent, _
    SecurityStatusReqID, _
    CFICode, _
    TradingSessionID, _
    UnsolicitedIndicator, _
    LastPx, _
    SecurityType, _
    MaturityMonthYear, _
    MaturityDay, _
    PutOrCall, _
    StrikePrice, _
    SecurityExchange, _
    SecurityDesc, _
    TransactTime, _
    TradeDate, _
    Text, _
    MDEntrySession, _
    MDSource, _
    MarketSegmentID, _
    SecurityStatus, _
    MarketCondition, _
    FastMarketIndicator, _
    Asset, _
    MatchEventIndicator, _
    SecurityGroup, _
    TESSecurityStatus, _
    SoldOutIndicator, _
    ConversionMode, _
    ConversionModeQualifier As String

    ''' <summary>
    ''' Instrument attribute pairs (type and value) written only in the NADEX layout. The group
    ''' count tag is emitted only when at least one pair exists.
    ''' </summary>
    Public InstAttribs As GroupList(Of FIXInstAttrib)
    ''' <summary>
    ''' Underlyings for the NADEX layout. Each one carries its own nested GroupList of alternate
    ''' IDs, and that nested list is filled through a second GetActive call during parsing.
    ''' </summary>
    Public Underlyings As GroupList(Of FIXUnderlying)
    ''' <summary>
    ''' Instrument legs for the LME layout. Each leg is written as four tags after a count tag, and
    ''' the count comes from this list.
    ''' </summary>
    Public InstrumentLegs As GroupList(Of FIXInstrumentLeg)
    ''' <summary>
    ''' Clearing price parameter entries for the Eurex layouts. A non-empty list replaces the status
    ''' fields in the built message, so a single built message carries either these entries or the
    ''' status fields, never both.
    ''' </summary>
    Public ClearingPriceParameters As GroupList(Of FIXClearingPriceParameter)
    ''' <summary>
    ''' Settlement prices and the LME abbreviated price. SettlPrice is filled from tag 730 only for
    ''' the Eurex RDI versions; every other version stores tag 730 in a clearing price parameter
    ''' entry instead.
    ''' </summary>
    Public PriorSettlPrice, _
    SettlPrice, _
    AbbreviatedPrice As String

#Region " Constructors "
    ''' <summary>
    ''' Builds an empty outbound message with the default version chosen by the base class. Set
    ''' MessageVersion before building, because the body layout depends on it.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXSecurityStatus, MessageCategory.Depth)
    End Sub
    ''' <summary>
    ''' Used for inbound data. The version and raw bytes go straight to the base constructor along
    ''' with this message's type and Depth category, and how the bytes are decoded is the base
    ''' class's concern.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXSecurityStatus, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub
#End Region
    ''' <summary>
    ''' Resets the base fields first and then this class's own state. Strings start as empty rather
    ''' than Nothing, so the builders and the XML writer can read them without null checks.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        ' New collections are created rather than cleared, so any reference a caller kept to the
        ' old ones no longer tracks this message.
        Symbols = New StringCollection
        SecurityTradingStatus = ""
        SecurityID = ""
        SecurityIDSource = ""
        HighPx = ""
        LowPx = ""
        HaltReason = ""
        SecurityTradingEvent = ""
        SecurityStatusReqID = ""
        CFICode = ""
        TradingSessionID = ""
        UnsolicitedIndicator = ""
        LastPx = ""
        SecurityType = ""
        MaturityMonthYear = ""
        MaturityDay = ""
        PutOrCall = ""
        StrikePrice = ""
        SecurityExchange = ""
        SecurityDesc = ""
        TransactTime = ""
        TradeDate = ""
        Text = ""
        MDSource = ""
        MDEntrySession = ""
        MarketSegmentID = ""
        SecurityStatus = ""
        FastMarketIndicator = ""
        ' The four group lists are created fresh together with the scalars, so after a reset every
        ' count tag built from them starts at zero.
        InstAttribs = New GroupList(Of FIXInstAttrib)
        Underlyings = New GroupList(Of FIXUnderlying)
        InstrumentLegs = New GroupList(Of FIXInstrumentLeg)
        ClearingPriceParameters = New GroupList(Of FIXClearingPriceParameter)
        Asset = ""
        MatchEventIndicator = ""
        SecurityGroup = ""
        TESSecurityStatus = ""
        PriorSettlPrice = ""
        SettlPrice = ""
        AbbreviatedPrice = ""
        ConversionMode = ""
        ConversionModeQualifier = ""
    End Sub

#Region " Build Message "
    ''' <summary>
    ''' Produces the wire form as ASCII bytes. It is the base header part followed by one
    ''' venue-specific body chosen by MessageVersion. A version with no matching Case produces only
    ''' the header part, because the Select has no Case Else.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsbMessage As New StringBuilder

        ' The base part must come first, because every venue body below only appends to the same
        ' builder.
        lsbMessage.Append(MyBase.BaseBuildMessage)

        Select Case CType(MessageVersion, FixMessageVersion)
            Case FixMessageVersion.ICE
                ' ICE sends every stored symbol as its own tag 55 and then the trading status
                ' only. For example, symbols "A" and "B" with status "2" give 55=A, 55=B, 326=2
                ' after the header.
                For Each lsSymbol As String In Symbols
                    AddTag(lsbMessage, "55", lsSymbol, False)
                Next
                AddTag(lsbMessage, "326", SecurityTradingStatus, False)

            ' CME also repeats tag 55 for every symbol and then sends identifiers, the high and
            ' low prices, halt data, the trading event and the trade date.
            Case FixMessageVersion.CME_FIXFAST
                For Each lsSymbol As String In Symbols
                    AddTag(lsbMessage, "55", lsSymbol, False)
                Next
                AddTag(lsbMessage, "48", SecurityID, False)
                AddTag(lsbMessage, "22", SecurityIDSource, False)
                AddTag(lsbMessage, "332", HighPx, False)
                AddTag(lsbMessage, "333", LowPx, False)
                AddTag(lsbMessage, "326", SecurityTradingStatus, False)
                AddTag(lsbMessage, "327", HaltReason, False)
                AddTag(lsbMessage, "1174", SecurityTradingEvent, False)
                AddTag(lsbMessage, "75", TradeDate, True)

            ' LME starts with the request ID and the abbreviated price. It uses Symbols(0) only,
            ' and the Count guard avoids an index error when no symbol was set.
            Case FixMessageVersion.LME
                AddTag(lsbMessage, "324", SecurityStatusReqID, False)
                AddTag(lsbMessage, "5474", AbbreviatedPrice, False)
                AddTag(lsbMessage, "326", SecurityTradingStatus, False)
                AddTag(lsbMessage, "327", HaltReason, False)
                AddTag(lsbMessage, "58", Text, False)
                AddTag(lsbMessage, "10037", MDEntrySession, True)
                AddTag(lsbMessage, "10035", MDSource, False)
                If Symbols.Count > 0 Then
                    AddTag(lsbMessage, "55", Symbols(0), False)
                End If
                AddTag(lsbMessage, "461", CFICode, False)

                ' The leg count is written before the legs and is taken from the list itself, so
                ' it always matches the legs that follow. Two legs give 10010=2 and then four tags
                ' per leg, eight in all.
                AddTag(lsbMessage, "10010", InstrumentLegs.Count, False)
                ' iterate instrument legs
                For Each loInstrumentLeg As FIXInstrumentLeg In InstrumentLegs
                    ' Each leg writes the prompt type, the rolling prompt, the maturity date and
                    ' the average prompt in that fixed order.
                    AddTag(lsbMessage, "10004", loInstrumentLeg.PromptType, False)
                    AddTag(lsbMessage, "10000", loInstrumentLeg.MaturityRollingPrompt, True)
                    AddTag(lsbMessage, "541", loInstrumentLeg.MaturityDate, True)
                    AddTag(lsbMessage, "10001", loInstrumentLeg.MaturityAveragePrompt, True)
                Next

                ' The strike price and trading session follow the leg group in the LME body.
                AddTag(lsbMessage, "202", StrikePrice, True)
                AddTag(lsbMessage, "336", TradingSessionID, True)

            ' NADEX sends the request ID and the first symbol, then the attribute group, then the
            ' underlyings group, and the status fields last.
            Case FixMessageVersion.NADEX
                AddTag(lsbMessage, "324", SecurityStatusReqID, False)
                If Symbols.Count > 0 Then
                    AddTag(lsbMessage, "55", Symbols(0), False)
                End If

                ' The attribute group, including its count tag 870, is skipped entirely when the
                ' list is empty. Two attributes give 870=2 followed by two 871/872 pairs.
                If InstAttribs.Count > 0 Then
                    AddTag(lsbMessage, "870", InstAttribs.Count, False)
                    ' iterate instrument attributes
                    For Each loInstAttrib As FIXInstAttrib In InstAttribs
                        AddTag(lsbMessage, "871", loInstAttrib.InstAttribType, False)
                        AddTag(lsbMessage, "872", loInstAttrib.InstAttribValue, False)
                    Next
                End If

                ' Unlike the attribute group, the underlying count 711 is written even when the
                ' list is empty, so an empty list still sends the count tag with a value of zero.
                AddTag(lsbMessage, "711", Underlyings.Count, False)
                ' iterate underlyings
                For Each loUnderlying As FIXUnderlying In Underlyings
                    AddTag(lsbMessage, "311", loUnderlying.UnderlyingSymbol, False)
                    AddTag(lsbMessage, "883", loUnderlying.UnderlyingEndValue, False)

                    ' Inside each underlying, tag 457 gives that underlying's own alternate ID
                    ' count, followed by one 458/459 pair per alternate ID. An underlying with
                    ' three IDs yields 457=3 and six more tags.
                    AddTag(lsbMessage, "457", loUnderlying.UnderlyingSecurityAltID.Count, False)
                    ' iterate AltIDs
                    For Each loUnderlyingAltId As FIXSecurityAltID In loUnderlying.UnderlyingSecurityAltID
                        AddTag(lsbMessage, "458", loUnderlyingAltId.SecurityAltID, False)
                        AddTag(lsbMessage, "459", loUnderlyingAltId.SecurityAltIDSource, False)
                    Next
                Next

                ' The unsolicited flag, trading status and last price close the NADEX body after
                ' both groups.
                AddTag(lsbMessage, "325", UnsolicitedIndicator, False)
                AddTag(lsbMessage, "326", SecurityTradingStatus, False)
                AddTag(lsbMessage, "31", LastPx, False)

            ' CBOE sends the request ID, the first symbol only, and then a run of instrument
            ' description fields ending with the status and transaction time.
            Case FixMessageVersion.CBOE
                AddTag(lsbMessage, "324", SecurityStatusReqID, False)
                If Symbols.Count > 0 Then
                    AddTag(lsbMessage, "55", Symbols(0), False)
                End If
                AddTag(lsbMessage, "48", SecurityID, False)
                AddTag(lsbMessage, "22", SecurityIDSource, False)
                AddTag(lsbMessage, "167", SecurityType, True)
                AddTag(lsbMessage, "200", MaturityMonthYear, True)
                AddTag(lsbMessage, "205", MaturityDay, True)
                AddTag(lsbMessage, "201", PutOrCall, True)
                AddTag(lsbMessage, "202", StrikePrice, True)
                AddTag(lsbMessage, "207", SecurityExchange, True)
                AddTag(lsbMessage, "107", SecurityDesc, True)
                AddTag(lsbMessage, "336", TradingSessionID, False)
                AddTag(lsbMessage, "325", UnsolicitedIndicator, True)
                AddTag(lsbMessage, "326", SecurityTradingStatus, True)
                AddTag(lsbMessage, "60", TransactTime, True)

            ' The two oldest Eurex EMDI versions use the 288xx tag family for clearing price
            ' entries. Later Eurex versions use the 25xx family for the same fields.
            Case FixMessageVersion.EurexEMDI, FixMessageVersion.EurexEMDI25
                AddTag(lsbMessage, "1300", MarketSegmentID, False)
                AddTag(lsbMessage, "48", SecurityID, False)
                AddTag(lsbMessage, "22", SecurityIDSource, False)
                ' Either the parameter group or the status block is written, depending only on
                ' whether the list has entries. A message with one parameter entry therefore omits
                ' SecurityStatus and TransactTime altogether.
                If ClearingPriceParameters.Count() > 0 Then
                    ' The group count comes from the list, and every entry writes the same sixteen
                    ' tags in the same order.
                    AddTag(lsbMessage, "28856", ClearingPriceParameters.Count(), False)
                    For Each loClearingPriceParameters As FIXClearingPriceParameter In ClearingPriceParameters
                        AddTag(lsbMessage, "28857", loClearingPriceParameters.BusinessDayType, False)
                        AddTag(lsbMessage, "28858", loClearingPriceParameters.ClearingPriceOffset, True)
                        AddTag(lsbMessage, "28859", loClearingPriceParameters.VegaMultiplier, True)
                        AddTag(lsbMessage, "28860", loClearingPriceParameters.AnnualTradingBusinessDays, True)
                        AddTag(lsbMessage, "28861", loClearingPriceParameters.TotalTradingBusinessDays, True)
                        AddTag(lsbMessage, "28862", loClearingPriceParameters.TradingBusinessDays, True)
                        AddTag(lsbMessage, "28852", loClearingPriceParameters.StandardVariance, True)
                        AddTag(lsbMessage, "28863", loClearingPriceParameters.RelatedClosePrice, True)
                        AddTag(lsbMessage, "28853", loClearingPriceParameters.RealisedVariance, True)
                        AddTag(lsbMessage, "28864", loClearingPriceParameters.InterestRate, True)
                        AddTag(lsbMessage, "1592", loClearingPriceParameters.DiscountFactor, True)
                        AddTag(lsbMessage, "28854", loClearingPriceParameters.ARMVM, True)
                        AddTag(lsbMessage, "28865", loClearingPriceParameters.OvernightInterestRate, True)
                        AddTag(lsbMessage, "1188", loClearingPriceParameters.Volatility, True)
                        AddTag(lsbMessage, "730", loClearingPriceParameters.SettlPrice, True)
                        AddTag(lsbMessage, "28866", loClearingPriceParameters.CalculationMethod, True)
                    Next
                Else
                    ' The status block uses 28828 for the fast market flag here. Later Eurex
                    ' versions send the same field as 2447.
                    AddTag(lsbMessage, "965", SecurityStatus, False)
                    AddTag(lsbMessage, "326", SecurityTradingStatus, False)
                    AddTag(lsbMessage, "28828", FastMarketIndicator, False)
                    AddTag(lsbMessage, "60", TransactTime, False)
                End If

            ' Eurex 4.0 and 5.0, both EMDI and RDI, add the security type and the prior and
            ' current settlement prices before the choice between group and status. The top-level
            ' SettlPrice is sent as 730, while each group entry's settlement price goes out as
            ' 2528.
            Case FixMessageVersion.EurexEMDI40, FixMessageVersion.EurexRDI40, _
            FixMessageVersion.EurexEMDI50, FixMessageVersion.EurexRDI50
                AddTag(lsbMessage, "1300", MarketSegmentID, False)
                AddTag(lsbMessage, "48", SecurityID, False)
                AddTag(lsbMessage, "22", SecurityIDSource, False)
                AddTag(lsbMessage, "167", SecurityType, True)
                AddTag(lsbMessage, "734", PriorSettlPrice, True)
                AddTag(lsbMessage, "730", SettlPrice, True)
                If ClearingPriceParameters.Count() > 0 Then
                    ' Count tag 2580 introduces the 25xx entries, and these versions add seven
                    ' 2888x tags per entry beyond the older layout.
                    AddTag(lsbMessage, "2580", ClearingPriceParameters.Count(), False)
                    For Each loClearingPriceParameters As FIXClearingPriceParameter In ClearingPriceParameters
                        AddTag(lsbMessage, "2581", loClearingPriceParameters.BusinessDayType, False)
                        AddTag(lsbMessage, "2582", loClearingPriceParameters.ClearingPriceOffset, True)
                        AddTag(lsbMessage, "2583", loClearingPriceParameters.VegaMultiplier, True)
                        AddTag(lsbMessage, "2584", loClearingPriceParameters.AnnualTradingBusinessDays, True)
                        AddTag(lsbMessage, "2585", loClearingPriceParameters.TotalTradingBusinessDays, True)
                        AddTag(lsbMessage, "2586", loClearingPriceParameters.TradingBusinessDays, True)
                        AddTag(lsbMessage, "2588", loClearingPriceParameters.StandardVariance, True)
                        AddTag(lsbMessage, "2589", loClearingPriceParameters.RelatedClosePrice, True)
                        AddTag(lsbMessage, "2587", loClearingPriceParameters.RealisedVariance, True)
                        AddTag(lsbMessage, "1190", loClearingPriceParameters.InterestRate, True)
                        AddTag(lsbMessage, "1592", loClearingPriceParameters.DiscountFactor, True)
                        AddTag(lsbMessage, "2590", loClearingPriceParameters.OvernightInterestRate, True)
                        AddTag(lsbMessage, "2591", loClearingPriceParameters.ARMVM, True)
                        AddTag(lsbMessage, "1188", loClearingPriceParameters.Volatility, True)
                        AddTag(lsbMessage, "2528", loClearingPriceParameters.SettlPrice, True)
                        AddTag(lsbMessage, "2592", loClearingPriceParameters.CalculationMethod, True)
                        AddTag(lsbMessage, "28881", loClearingPriceParameters.AnnualCalendarDays, True)
                        AddTag(lsbMessage, "28880", loClearingPriceParameters.RemainingCalendarDays, True)
                        AddTag(lsbMessage, "28883", loClearingPriceParameters.CurrentPaymentParameter, True)
                        AddTag(lsbMessage, "28884", loClearingPriceParameters.AccruedPaymentParameter, True)
                        AddTag(lsbMessage, "28882", loClearingPriceParameters.RelatedIndexValue, True)
                        AddTag(lsbMessage, "28885", loClearingPriceParameters.CurrentCollectionParameter, True)
                        AddTag(lsbMessage, "28886", loClearingPriceParameters.AccruedCollectionParameter, True)
                    Next
                Else
                    ' The status block for 4.0 and 5.0 adds the trading event and the TES status
                    ' to the older status set, and uses 2447 for the fast market flag.
                    AddTag(lsbMessage, "965", SecurityStatus, False)
                    AddTag(lsbMessage, "326", SecurityTradingStatus, False)
                    AddTag(lsbMessage, "2447", FastMarketIndicator, False)
                    AddTag(lsbMessage, "1174", SecurityTradingEvent, False)
                    AddTag(lsbMessage, "60", TransactTime, False)
                    AddTag(lsbMessage, "25045", TESSecurityStatus, False)
                End If

            ' Eurex 6.0 through 9.1 keep the 4.0 layout. The only change is two extra status tags,
            ' market condition and sold-out indicator.
            Case FixMessageVersion.EurexEMDI60, FixMessageVersion.EurexRDI60, _
                 FixMessageVersion.EurexEMDI61, FixMessageVersion.EurexRDI61, _
                 FixMessageVersion.EurexEMDI70, FixMessageVersion.EurexRDI70, _
                 FixMessageVersion.EurexEMDI71, FixMessageVersion.EurexRDI71, _
                 FixMessageVersion.EurexEMDI80, FixMessageVersion.EurexRDI80, _
                 FixMessageVersion.EurexEMDI81, FixMessageVersion.EurexRDI81, _
                 FixMessageVersion.EurexEMDI90, FixMessageVersion.EurexRDI90, _
                 FixMessageVersion.EurexEMDI91, FixMessageVersion.EurexRDI91
                AddTag(lsbMessage, "1300", MarketSegmentID, False)
                AddTag(lsbMessage, "48", SecurityID, False)
                AddTag(lsbMessage, "22", SecurityIDSource, False)
                AddTag(lsbMessage, "167", SecurityType, True)
                AddTag(lsbMessage, "734", PriorSettlPrice, True)
                AddTag(lsbMessage, "730", SettlPrice, True)
                If ClearingPriceParameters.Count() > 0 Then
                    AddTag(lsbMessage, "2580", ClearingPriceParameters.Count(), False)
                    For Each loClearingPriceParameters As FIXClearingPriceParameter In ClearingPriceParameters
                        AddTag(lsbMessage, "2581", loClearingPriceParameters.BusinessDayType, False)
                        AddTag(lsbMessage, "2582", loClearingPriceParameters.ClearingPriceOffset, True)
                        AddTag(lsbMessage, "2583", loClearingPriceParameters.VegaMultiplier, True)
                        AddTag(lsbMessage, "2584", loClearingPriceParameters.AnnualTradingBusinessDays, True)
                        AddTag(lsbMessage, "2585", loClearingPriceParameters.TotalTradingBusinessDays, True)
                        AddTag(lsbMessage, "2586", loClearingPriceParameters.TradingBusinessDays, True)
                        AddTag(lsbMessage, "2588", loClearingPriceParameters.StandardVariance, True)
                        AddTag(lsbMessage, "2589", loClearingPriceParameters.RelatedClosePrice, True)
                        AddTag(lsbMessage, "2587", loClearingPriceParameters.RealisedVariance, True)
                        AddTag(lsbMessage, "1190", loClearingPriceParameters.InterestRate, True)
                        AddTag(lsbMessage, "1592", loClearingPriceParameters.DiscountFactor, True)
                        AddTag(lsbMessage, "2590", loClearingPriceParameters.OvernightInterestRate, True)
                        AddTag(lsbMessage, "2591", loClearingPriceParameters.ARMVM, True)
                        AddTag(lsbMessage, "1188", loClearingPriceParameters.Volatility, True)
                        AddTag(lsbMessage, "2528", loClearingPriceParameters.SettlPrice, True)
                        AddTag(lsbMessage, "2592", loClearingPriceParameters.CalculationMethod, True)
                        AddTag(lsbMessage, "28881", loClearingPriceParameters.AnnualCalendarDays, True)
                        AddTag(lsbMessage, "28880", loClearingPriceParameters.RemainingCalendarDays, True)
                        AddTag(lsbMessage, "28883", loClearingPriceParameters.CurrentPaymentParameter, True)
                        AddTag(lsbMessage, "28884", loClearingPriceParameters.AccruedPaymentParameter, True)
                        AddTag(lsbMessage, "28882", loClearingPriceParameters.RelatedIndexValue, True)
                        AddTag(lsbMessage, "28885", loClearingPriceParameters.CurrentCollectionParameter, True)
                        AddTag(lsbMessage, "28886", loClearingPriceParameters.AccruedCollectionParameter, True)
                    Next
                Else
                    AddTag(lsbMessage, "965", SecurityStatus, False)
                    AddTag(lsbMessage, "326", SecurityTradingStatus, False)
                    ' MarketCondition and SoldOutIndicator appear on the wire only from these
                    ' versions onward.
                    AddTag(lsbMessage, "2705", MarketCondition, False)
                    AddTag(lsbMessage, "2447", FastMarketIndicator, False)
                    AddTag(lsbMessage, "1174", SecurityTradingEvent, False)
                    AddTag(lsbMessage, "25155", SoldOutIndicator, False)
                    AddTag(lsbMessage, "60", TransactTime, False)
                    AddTag(lsbMessage, "25045", TESSecurityStatus, False)
                End If

            ' Eurex 10.0 through 14.0 add the high and low prices to the status block. RDI 11.0
            ' and 11.1 are not listed here and are handled by their own Case below.
            Case FixMessageVersion.EurexEMDI100, FixMessageVersion.EurexRDI100, _
                 FixMessageVersion.EurexEMDI101, FixMessageVersion.EurexRDI101, _
                 FixMessageVersion.EurexEMDI110, _
                 FixMessageVersion.EurexEMDI111, _
                 FixMessageVersion.EurexEMDI120, FixMessageVersion.EurexRDI120, _
                 FixMessageVersion.EurexEMDI121, FixMessageVersion.EurexRDI121, _
                 FixMessageVersion.EurexEMDI130, FixMessageVersion.EurexRDI130, _
                 FixMessageVersion.EurexEMDI131, FixMessageVersion.EurexRDI131, _
                 FixMessageVersion.EurexEMDI140, FixMessageVersion.EurexRDI140
                AddTag(lsbMessage, "1300", MarketSegmentID, False)
                AddTag(lsbMessage, "48", SecurityID, False)
                AddTag(lsbMessage, "22", SecurityIDSource, False)
                AddTag(lsbMessage, "167", SecurityType, True)
                AddTag(lsbMessage, "734", PriorSettlPrice, True)
                AddTag(lsbMessage, "730", SettlPrice, True)
                If ClearingPriceParameters.Count() > 0 Then
                    AddTag(lsbMessage, "2580", ClearingPriceParameters.Count(), False)
                    For Each loClearingPriceParameters As FIXClearingPriceParameter In ClearingPriceParameters
                        AddTag(lsbMessage, "2581", loClearingPriceParameters.BusinessDayType, False)
                        AddTag(lsbMessage, "2582", loClearingPriceParameters.ClearingPriceOffset, True)
                        AddTag(lsbMessage, "2583", loClearingPriceParameters.VegaMultiplier, True)
                        AddTag(lsbMessage, "2584", loClearingPriceParameters.AnnualTradingBusinessDays, True)
                        AddTag(lsbMessage, "2585", loClearingPriceParameters.TotalTradingBusinessDays, True)
                        AddTag(lsbMessage, "2586", loClearingPriceParameters.TradingBusinessDays, True)
                        AddTag(lsbMessage, "2588", loClearingPriceParameters.StandardVariance, True)
                        AddTag(lsbMessage, "2589", loClearingPriceParameters.RelatedClosePrice, True)
                        AddTag(lsbMessage, "2587", loClearingPriceParameters.RealisedVariance, True)
                        AddTag(lsbMessage, "1190", loClearingPriceParameters.InterestRate, True)
                        AddTag(lsbMessage, "1592", loClearingPriceParameters.DiscountFactor, True)
                        AddTag(lsbMessage, "2590", loClearingPriceParameters.OvernightInterestRate, True)
                        AddTag(lsbMessage, "2591", loClearingPriceParameters.ARMVM, True)
                        AddTag(lsbMessage, "1188", loClearingPriceParameters.Volatility, True)
                        AddTag(lsbMessage, "2528", loClearingPriceParameters.SettlPrice, True)
                        AddTag(lsbMessage, "2592", loClearingPriceParameters.CalculationMethod, True)
                        AddTag(lsbMessage, "28881", loClearingPriceParameters.AnnualCalendarDays, True)
                        AddTag(lsbMessage, "28880", loClearingPriceParameters.RemainingCalendarDays, True)
                        AddTag(lsbMessage, "28883", loClearingPriceParameters.CurrentPaymentParameter, True)
                        AddTag(lsbMessage, "28884", loClearingPriceParameters.AccruedPaymentParameter, True)
                        AddTag(lsbMessage, "28882", loClearingPriceParameters.RelatedIndexValue, True)
                        AddTag(lsbMessage, "28885", loClearingPriceParameters.CurrentCollectionParameter, True)
                        AddTag(lsbMessage, "28886", loClearingPriceParameters.AccruedCollectionParameter, True)
                    Next
                Else
                    AddTag(lsbMessage, "965", SecurityStatus, False)
                    AddTag(lsbMessage, "326", SecurityTradingStatus, False)
                    AddTag(lsbMessage, "2705", MarketCondition, False)
                    AddTag(lsbMessage, "2447", FastMarketIndicator, False)
                    AddTag(lsbMessage, "1174", SecurityTradingEvent, False)
                    AddTag(lsbMessage, "25155", SoldOutIndicator, False)
                    ' The high and low prices sit between the sold-out flag and the transaction
                    ' time in these versions.
                    AddTag(lsbMessage, "332", HighPx, False)
                    AddTag(lsbMessage, "333", LowPx, False)
                    AddTag(lsbMessage, "60", TransactTime, False)
                    AddTag(lsbMessage, "25045", TESSecurityStatus, False)
                End If

            ' RDI 11.0 and 11.1 match the 10.0 layout except for one extra tag on each clearing
            ' price entry.
            Case FixMessageVersion.EurexRDI110, FixMessageVersion.EurexRDI111
                AddTag(lsbMessage, "1300", MarketSegmentID, False)
                AddTag(lsbMessage, "48", SecurityID, False)
                AddTag(lsbMessage, "22", SecurityIDSource, False)
                AddTag(lsbMessage, "167", SecurityType, True)
                AddTag(lsbMessage, "734", PriorSettlPrice, True)
                AddTag(lsbMessage, "730", SettlPrice, True)
                If ClearingPriceParameters.Count() > 0 Then
                    AddTag(lsbMessage, "2580", ClearingPriceParameters.Count(), False)
                    For Each loClearingPriceParameters As FIXClearingPriceParameter In ClearingPriceParameters
                        AddTag(lsbMessage, "2581", loClearingPriceParameters.BusinessDayType, False)
                        AddTag(lsbMessage, "2582", loClearingPriceParameters.ClearingPriceOffset, True)
                        AddTag(lsbMessage, "2583", loClearingPriceParameters.VegaMultiplier, True)
                        AddTag(lsbMessage, "2584", loClearingPriceParameters.AnnualTradingBusinessDays, True)
                        AddTag(lsbMessage, "2585", loClearingPriceParameters.TotalTradingBusinessDays, True)
                        AddTag(lsbMessage, "2586", loClearingPriceParameters.TradingBusinessDays, True)
                        AddTag(lsbMessage, "2588", loClearingPriceParameters.StandardVariance, True)
                        AddTag(lsbMessage, "2589", loClearingPriceParameters.RelatedClosePrice, True)
                        AddTag(lsbMessage, "2587", loClearingPriceParameters.RealisedVariance, True)
                        AddTag(lsbMessage, "1190", loClearingPriceParameters.InterestRate, True)
                        AddTag(lsbMessage, "1592", loClearingPriceParameters.DiscountFactor, True)
                        AddTag(lsbMessage, "2590", loClearingPriceParameters.OvernightInterestRate, True)
                        AddTag(lsbMessage, "2591", loClearingPriceParameters.ARMVM, True)
                        AddTag(lsbMessage, "1188", loClearingPriceParameters.Volatility, True)
                        AddTag(lsbMessage, "2528", loClearingPriceParameters.SettlPrice, True)
                        AddTag(lsbMessage, "2592", loClearingPriceParameters.CalculationMethod, True)
                        AddTag(lsbMessage, "28881", loClearingPriceParameters.AnnualCalendarDays, True)
                        AddTag(lsbMessage, "28880", loClearingPriceParameters.RemainingCalendarDays, True)
                        AddTag(lsbMessage, "28883", loClearingPriceParameters.CurrentPaymentParameter, True)
                        AddTag(lsbMessage, "28884", loClearingPriceParameters.AccruedPaymentParameter, True)
                        AddTag(lsbMessage, "28882", loClearingPriceParameters.RelatedIndexValue, True)
                        AddTag(lsbMessage, "28885", loClearingPriceParameters.CurrentCollectionParameter, True)
                        AddTag(lsbMessage, "28886", loClearingPriceParameters.AccruedCollectionParameter, True)
                        ' Tag 30159 is emitted only for these two versions. ParseTag accepts it
                        ' for any version.
                        AddTag(lsbMessage, "30159", loClearingPriceParameters.CurrentAccruedInterestAmt, True)
                    Next
                Else
                    AddTag(lsbMessage, "965", SecurityStatus, False)
                    AddTag(lsbMessage, "326", SecurityTradingStatus, False)
                    AddTag(lsbMessage, "2705", MarketCondition, False)
                    AddTag(lsbMessage, "2447", FastMarketIndicator, False)
                    AddTag(lsbMessage, "1174", SecurityTradingEvent, False)
                    AddTag(lsbMessage, "25155", SoldOutIndicator, False)
                    AddTag(lsbMessage, "332", HighPx, False)
                    AddTag(lsbMessage, "333", LowPx, False)
                    AddTag(lsbMessage, "60", TransactTime, False)
                    AddTag(lsbMessage, "25045", TESSecurityStatus, False)
                End If
        End Select

        ' ASCII encoding maps any character outside the ASCII range to a replacement character, so
        ' field text is expected to be plain ASCII.
        Return Encoding.ASCII.GetBytes(lsbMessage.ToString())

    End Function
#End Region
#Region " Parse Message "
    ''' <summary>
    ''' Called once per received tag. It returns True when the tag was stored or deliberately
    ''' ignored, and False when neither the base class nor this class recognises it, which leaves
    ''' the caller to decide what to do.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' Tags that the base class handles never reach the Select below, so a base tag cannot be
        ' reused here for a message field.
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        ' Parsing accepts the union of every venue's tags regardless of MessageVersion. The only
        ' version-dependent tag is 730.
        Select Case piTag
            ' Symbols are appended rather than overwritten, so repeated tag 55s accumulate.
            ' Parsing into an object that already holds symbols adds to them.
            Case 55
                Symbols.Add(psValue)

            Case 58
                Text = psValue

            Case 326
                SecurityTradingStatus = psValue

            Case 48
                SecurityID = psValue

            Case 22
                SecurityIDSource = psValue

            Case 332
                HighPx = psValue

            Case 333
                LowPx = psValue

            Case 327
                HaltReason = psValue

            Case 10037
                MDEntrySession = psValue

            Case 1174
                SecurityTradingEvent = psValue

            Case 324
                SecurityStatusReqID = psValue

            Case 461
                CFICode = psValue
            Case 10004
                ' Leg fields go into whatever entry GetActive returns for the tag, so the way tags
                ' are grouped into legs is decided by GroupList. The 10010 count tag itself is
                ' ignored.
                InstrumentLegs.GetActive(piTag).PromptType = psValue
            Case 10000
                InstrumentLegs.GetActive(piTag).MaturityRollingPrompt = psValue
            Case 541
                InstrumentLegs.GetActive(piTag).MaturityDate = psValue
            Case 10001
                InstrumentLegs.GetActive(piTag).MaturityAveragePrompt = psValue
            Case 336
                TradingSessionID = psValue

            Case 325
                UnsolicitedIndicator = psValue

            Case 31
                LastPx = psValue

            Case 75
                TradeDate = psValue

            Case 871
                InstAttribs.GetActive(piTag).InstAttribType = psValue

            Case 872
                InstAttribs.GetActive(piTag).InstAttribValue = psValue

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

            Case 107
                SecurityDesc = psValue

            Case 60
                TransactTime = psValue

            Case 311
                ' Only the two underlying scalar values are trimmed of surrounding spaces. Every
                ' other tag is stored exactly as received.
                Underlyings.GetActive(piTag).UnderlyingSymbol = Trim(psValue)

            Case 883
                Underlyings.GetActive(piTag).UnderlyingEndValue = Trim(psValue)

            Case 457
                ' The count tag only calls GetActive, discarding the result and setting no field.
                ' Any effect comes from GetActive itself, and the count value is not kept.
                Underlyings.GetActive(piTag)

            Case 458
                ' Alternate IDs use two levels of GetActive: the current underlying first, then
                ' the current entry in that underlying's own ID list, both keyed by the same tag
                ' number.
                Underlyings.GetActive(piTag).UnderlyingSecurityAltID.GetActive(piTag).SecurityAltID = psValue

            Case 459
                Underlyings.GetActive(piTag).UnderlyingSecurityAltID.GetActive(piTag).SecurityAltIDSource = psValue

            Case 10035
                MDSource = psValue

            Case 1300
                MarketSegmentID = psValue

            Case 965
                SecurityStatus = psValue
            Case 2705
                MarketCondition = psValue
            ' Paired Case values map the older 288xx numbering and the newer numbering onto one
            ' field. Either family is accepted whatever the version, while the builder picks one
            ' by version.
            Case 2447, 28828
                FastMarketIndicator = psValue
            ' Clearing price fields fill the entry that GetActive returns for each tag. The group
            ' count tags 2580 and 28856 are ignored, so the count is rebuilt from the list when a
            ' message is built.
            Case 2581, 28857
                ClearingPriceParameters.GetActive(piTag).BusinessDayType = psValue
            Case 2582, 28858
                ClearingPriceParameters.GetActive(piTag).ClearingPriceOffset = psValue
            Case 2583, 28859
                ClearingPriceParameters.GetActive(piTag).VegaMultiplier = psValue
            Case 2584, 28860
                ClearingPriceParameters.GetActive(piTag).AnnualTradingBusinessDays = psValue
            Case 2585, 28861
                ClearingPriceParameters.GetActive(piTag).TotalTradingBusinessDays = psValue
            Case 2586, 28862
                ClearingPriceParameters.GetActive(piTag).TradingBusinessDays = psValue
            Case 2588, 28852
                ClearingPriceParameters.GetActive(piTag).StandardVariance = psValue
            Case 2589, 28863
                ClearingPriceParameters.GetActive(piTag).RelatedClosePrice = psValue
            Case 2587, 28853
                ClearingPriceParameters.GetActive(piTag).RealisedVariance = psValue
            Case 1190, 28864
                ClearingPriceParameters.GetActive(piTag).InterestRate = psValue
            ' DiscountFactor 1592 and Volatility 1188 have a single number, shared by both Eurex
            ' numbering families.
            Case 1592
                ClearingPriceParameters.GetActive(piTag).DiscountFactor = psValue
            Case 2591, 28854
                ClearingPriceParameters.GetActive(piTag).ARMVM = psValue
            Case 2590, 28865
                ClearingPriceParameters.GetActive(piTag).OvernightInterestRate = psValue
            Case 1188
                ClearingPriceParameters.GetActive(piTag).Volatility = psValue
            ' Tag 730 is ambiguous across versions. For example, 730=101.5 on an RDI version sets
            ' the top-level SettlPrice, while the same tag on an EMDI version sets SettlPrice in a
            ' clearing price entry.
            Case 730
                Select Case CType(MessageVersion, FixMessageVersion)
                    Case FixMessageVersion.EurexRDI40, FixMessageVersion.EurexRDI50, _
                    FixMessageVersion.EurexRDI60, FixMessageVersion.EurexRDI61, _
                    FixMessageVersion.EurexRDI70, FixMessageVersion.EurexRDI71, _
                    FixMessageVersion.EurexRDI80, FixMessageVersion.EurexRDI81, _
                    FixMessageVersion.EurexRDI90, FixMessageVersion.EurexRDI91, _
                    FixMessageVersion.EurexRDI100, FixMessageVersion.EurexRDI101, _
                    FixMessageVersion.EurexRDI110, FixMessageVersion.EurexRDI111, _
                    FixMessageVersion.EurexRDI120, FixMessageVersion.EurexRDI121, _
                    FixMessageVersion.EurexRDI130, FixMessageVersion.EurexRDI131, _
                    FixMessageVersion.EurexRDI140
                        SettlPrice = psValue
                    ' Any version not named above, including every EMDI version, sends tag 730
                    ' into the group.
                    Case Else
                        ClearingPriceParameters.GetActive(piTag).SettlPrice = psValue
                End Select
            Case 734
                PriorSettlPrice = psValue
            ' Tag 2528 always targets the group entry's settlement price, whatever the version.
            Case 2528
                ClearingPriceParameters.GetActive(piTag).SettlPrice = psValue
            Case 2592, 28866
                ClearingPriceParameters.GetActive(piTag).CalculationMethod = psValue
            Case 28881
                ClearingPriceParameters.GetActive(piTag).AnnualCalendarDays = psValue
            Case 28880
                ClearingPriceParameters.GetActive(piTag).RemainingCalendarDays = psValue
            Case 28883
                ClearingPriceParameters.GetActive(piTag).CurrentPaymentParameter = psValue
            Case 28884
                ClearingPriceParameters.GetActive(piTag).AccruedPaymentParameter = psValue
            Case 28882
                ClearingPriceParameters.GetActive(piTag).RelatedIndexValue = psValue
            Case 28885
                ClearingPriceParameters.GetActive(piTag).CurrentCollectionParameter = psValue
            Case 28886
                ClearingPriceParameters.GetActive(piTag).AccruedCollectionParameter = psValue
            Case 30159
                ClearingPriceParameters.GetActive(piTag).CurrentAccruedInterestAmt = psValue
            Case 6937
                Asset = psValue
            Case 5799
                MatchEventIndicator = psValue
            Case 1151
                SecurityGroup = psValue
            Case 25045
                TESSecurityStatus = psValue
            Case 25155
                SoldOutIndicator = psValue
            Case 5474
                AbbreviatedPrice = psValue
            Case 28909
                ConversionMode = psValue
            Case 28910
                ConversionModeQualifier = psValue
            ' OvernightInterestRateName is stored on the entry but is not written by any branch of
            ' BuildMessageBytes.
            Case 28915
                ClearingPriceParameters.GetActive(piTag).OvernightInterestRateName = psValue
            ' Count tags are accepted and then discarded, which is why the builder takes every
            ' count from the list size instead. Case 28856 has no body, so it also falls through
            ' to Return True.
            Case 711
                ' do nothing with the number of related sym tags
            Case 870
                ' do nothing with the number of inst attrib tags
            Case 2580
                ' do nothing with the number of prices here
            Case 10010
                ' do nothing with the number of instrument leg tags
            Case 28856


            ' Tags not recognised here are reported as unhandled rather than dropped silently.
            Case Else
                Return False

        End Select

        ' Every matched Case, including the empty count cases, ends here and reports the tag as
        ' handled.
        Return True
    End Function
#End Region
#Region " Build XML "
    ''' <summary>
    ''' Writes every field regardless of MessageVersion, so values that a venue layout would not
    ''' send still appear. Empty strings are passed to SaveAttribute like any other value.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim loXmlDoc As New XmlDocument
        ' The element name comes from MessageType.ToString(). The XmlDocument only acts as the
        ' node factory and owner, and only the node's markup is returned.
        Dim loXMLNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXmlDoc.AppendChild(loXMLNode)

        ' Base attributes are written first, so they come before this class's attributes on the
        ' element.
        Call SaveBaseAttributes(loXMLNode)

        XMLUtil.SaveAttribute(loXMLNode, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(loXMLNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(loXMLNode, "SecurityIDSource", SecurityIDSource)
        XMLUtil.SaveAttribute(loXMLNode, "HighPx", HighPx)
        XMLUtil.SaveAttribute(loXMLNode, "LowPx", LowPx)
        XMLUtil.SaveAttribute(loXMLNode, "HaltReason", HaltReason)
        XMLUtil.SaveAttribute(loXMLNode, "SecurityTradingEvent", SecurityTradingEvent)

        ' Symbols cannot share one attribute name, so each symbol becomes a child Symbol element
        ' carrying a Symbol attribute, in collection order.
        For Each lsSymbol As String In Symbols
            Dim loXMLSymbolNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, "Symbol", "")
            loXMLNode.AppendChild(loXMLSymbolNode)
            XMLUtil.SaveAttribute(loXMLSymbolNode, "Symbol", lsSymbol)
        Next

        XMLUtil.SaveAttribute(loXMLNode, "SecurityStatusReqID", SecurityStatusReqID)
        XMLUtil.SaveAttribute(loXMLNode, "CFICode", CFICode)

        ' Each leg writes its own XML under the root node, so the leg format is defined by
        ' FIXInstrumentLeg rather than here.
        For Each loIL As FIXInstrumentLeg In InstrumentLegs
            loIL.AddMessageXML(loXMLNode)
        Next

        XMLUtil.SaveAttribute(loXMLNode, "TradingSessionID", TradingSessionID)
        XMLUtil.SaveAttribute(loXMLNode, "UnsolicitedIndicator", UnsolicitedIndicator)
        XMLUtil.SaveAttribute(loXMLNode, "LastPx", LastPx)
        XMLUtil.SaveAttribute(loXMLNode, "SecurityType", SecurityType)
        XMLUtil.SaveAttribute(loXMLNode, "MaturityMonthYear", MaturityMonthYear)
        XMLUtil.SaveAttribute(loXMLNode, "MaturityDay", MaturityDay)
        XMLUtil.SaveAttribute(loXMLNode, "PutOrCall", PutOrCall)
        XMLUtil.SaveAttribute(loXMLNode, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(loXMLNode, "SecurityExchange", SecurityExchange)
        XMLUtil.SaveAttribute(loXMLNode, "SecurityDesc", SecurityDesc)
        XMLUtil.SaveAttribute(loXMLNode, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(loXMLNode, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(loXMLNode, "Text", Text)
        ' This is the only call here that passes a fourth argument to SaveAttribute; what False
        ' changes is decided inside XMLUtil.
        XMLUtil.SaveAttribute(loXMLNode, "MDEntrySession", MDEntrySession, False)
        XMLUtil.SaveAttribute(loXMLNode, "MDSource", MDSource)
        XMLUtil.SaveAttribute(loXMLNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(loXMLNode, "SecurityStatus", SecurityStatus)
        XMLUtil.SaveAttribute(loXMLNode, "MarketCondition", MarketCondition)
        XMLUtil.SaveAttribute(loXMLNode, "FastMarketIndicator", FastMarketIndicator)
        XMLUtil.SaveAttribute(loXMLNode, "Asset", Asset)
        XMLUtil.SaveAttribute(loXMLNode, "MatchEventIndicator", MatchEventIndicator)
        XMLUtil.SaveAttribute(loXMLNode, "SecurityGroup", SecurityGroup)
        XMLUtil.SaveAttribute(loXMLNode, "TESSecurityStatus", TESSecurityStatus)
        XMLUtil.SaveAttribute(loXMLNode, "SoldOutIndicator", SoldOutIndicator)
        XMLUtil.SaveAttribute(loXMLNode, "PriorSettlPrice", PriorSettlPrice)
        XMLUtil.SaveAttribute(loXMLNode, "SettlPrice", SettlPrice)
        XMLUtil.SaveAttribute(loXMLNode, "AbbreviatedPrice", AbbreviatedPrice)
        XMLUtil.SaveAttribute(loXMLNode, "ConversionMode", ConversionMode)
        XMLUtil.SaveAttribute(loXMLNode, "ConversionModeQualifier", ConversionModeQualifier)

        ' Attributes, underlyings and clearing price entries each append their own child nodes
        ' after all scalar attributes have been set.
        For Each loInstAttrib As FIXInstAttrib In InstAttribs
            loInstAttrib.AddMessageXML(loXMLNode)
        Next

        For Each loUnderlying As FIXUnderlying In Underlyings
            loUnderlying.AddMessageXML(loXMLNode)
        Next

        ' Every clearing price entry is written, including fields such as
        ' OvernightInterestRateName that the wire builder leaves out.
        For Each loClearingPriceParameters As FIXClearingPriceParameter In ClearingPriceParameters
            loClearingPriceParameters.AddMessageXML(loXMLNode)
        Next

        ' OuterXml returns the root element with all its attributes and children. There is no XML
        ' declaration, because the document node itself is not serialised.
        Return loXMLNode.OuterXml

    End Function
#End Region

End Class
