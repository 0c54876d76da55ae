' Holds an order cancel/replace message as raw strings plus six collections for repeating groups,
' and converts it between three forms. InitMessageData resets everything to empty. ParseTag fills
' the fields one incoming tag at a time, after MsgFIXBase has had first chance at each tag.
' BuildMessageBytes writes the fields back as ASCII tag text whose tag set and order depend on the
' venue dialect named by MessageVersion. BuildMessageXML renders the same fields as XML attributes
' and child elements regardless of dialect. A new field therefore needs a reset, a parse case, a
' line in each dialect branch that carries it and an XML attribute.
#Region " Imports "

Imports System.Xml

#End Region

''' <summary>
''' All message data lives in public, mutable fields, so callers set them directly before building
''' and read them directly after parsing; no property validates or converts a value.
''' </summary>
Public Class MsgFIXCancelReplace
    Inherits MsgFIXBase

#Region " Constructor "

    ''' <summary>
    ''' Creates a new message.
    ''' </summary>
    Public Sub New()
        ' Used when composing a message from scratch: only the fixed type and category are passed
        ' up, with no version and no raw data.
        MyBase.New(MessageType.FIXCancelReplace, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Creates a new message.
    ''' </summary>
    ''' <param name="piMessageVersion">The message version.</param>
    ''' <param name="pbData">Data for the message.</param>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        ' Used for messages built from received data: the version and raw bytes go to MsgFIXBase
        ' together with the same fixed type and category. The version later selects the dialect
        ' branch in BuildMessageBytes and decides how ParseTag reads tags 9701, 9702, 9706 and
        ' 9707.
        MyBase.New(MessageType.FIXCancelReplace, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Init Message Data "

    ''' <summary>
    ''' Returns the message to its empty state in two stages: base fields first, then every field
    ''' declared here. The six collections must exist before ParseTag or BuildMessageBytes runs,
    ''' because both call Count, For Each or GetActive on them with no Nothing check. They are
    ''' replaced with new instances rather than cleared, so a list obtained earlier keeps its old
    ''' contents and no longer belongs to this message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        ' Resets the state MsgFIXBase owns, so the whole message starts empty and not just the
        ' fields of this class.
        BaseInitMessageData()

        ' The empty string, not Nothing, is the "no value" state for each string field reset here,
        ' so AddTag and XMLUtil.SaveAttribute always receive a String instance for these fields.
        Account = ""
        ClOrdID = ""
        ListID = ""
        HandlInst = ""
        ExecInst = ""
        OrderID = ""
        OrderQty = ""
        OrdType = ""
        OrigClOrdID = ""
        Price = ""
        SecurityID = ""
        Side = ""
        Symbol = ""
        SecurityExchange = ""
        CFICode = ""
        ' This leg group is read only by the LME branch of BuildMessageBytes (tags 10010, 10004,
        ' 10000, 541 and 10001). ParseTag fills it through GetActive.
        InstrumentLegs = New GroupList(Of FIXInstrumentLeg)
        Text = ""
        TimeInForce = ""
        TransactTime = ""
        OpenClose = ""
        StopPx = ""
        SecurityDesc = ""
        ClientID = ""
        MinQty = ""
        SecurityType = ""
        CustomerOrFirm = ""
        MaxShow = ""
        ExpireDate = ""
        OmnibusAccount = ""
        CtiCode = ""
        FeeBilling = ""
        GiveUpFirm = ""
        CmtaGiveupCD = ""
        PostExecutionAllocation = ""
        CorrelationClOrdID = ""
        OrderQtyFlag = ""
        OriginatorUserId = ""
        ClearingAccount = ""
        ClearingFirm = ""
        AccountCode = ""
        CustomerAccountRefId = ""
        ' This allocation group is written only by the CME branch: its count goes under tag 78 and
        ' each AllocAccount under tag 79.
        Allocs = New GroupList(Of FIXAlloc)
        ExecBroker = ""
        ExDestination = ""
        SecurityIDSource = ""
        MaturityMonthYear = ""
        MaturityDate = ""
        PutOrCall = ""
        StrikePrice = ""
        CustOrderHandlingInst = ""
        Rule80A = ""
        CoveredOrUncovered = ""
        DiscretionInst = ""
        DiscretionOffset = ""
        ClearingOptionalData = ""
        MultiLegPositionEffects = ""
        MultilegCoveredOrUncovered = ""
        MultilegStockClearingFirm = ""
        OrderOrigin = ""
        ShortSaleInidicator = ""
        PriceType = ""
        ManualOrderIndicator = ""
        ExpireTime = ""
        CustOrderCapacity = ""
        AccountType = ""
        MemoField = ""
        Memo = ""
        MaxFloor = ""
        DiscretionMoveType = ""
        CustomGroupID = ""
        ' A plain List of strings rather than a GroupList: each parsed tag 336 is appended as its
        ' own entry, and duplicates are kept.
        TradingSessions = New List(Of String)
        ' Parties is written by the LME, NADEX, Fidessa and EuronextOptiq branches, and each uses
        ' a different set and order of member tags.
        Parties = New GroupList(Of FIXParty)
        MarketSegmentID = ""
        SimpleSecurityID = ""
        TargetPartyIDSessionID = ""
        PartyIDTakeUpTradingFirm = ""
        PartyIDOrderOriginationFirm = ""
        PartyIDBeneficiary = ""
        ApplSeqIndicator = ""
        PriceValidityCheckType = ""
        TradingSessionSubID = ""
        TradingCapacity = ""
        RegulatoryText = ""
        FreeText1 = ""
        FreeText2 = ""
        FreeText3 = ""
        TrailingDelta = ""
        ActivationValue = ""
        SelfMatchPreventionID = ""
        SelfMatchPreventionInstruction = ""
        PreTradeAnonymity = ""
        FrequentTraderID = ""
        StpIdentifier = ""
        StpFlagsValue = ""
        OEOID = ""
        ExpectedRemaining = ""
        CorrespondentFirmNumber = ""
        CmtaFirmNumber = ""
        SubAccount = ""
        DirectElectronicAccess = ""
        LiquidityProvision = ""
        ClientBranchCountry = ""
        CommodityDerivIndicator = ""
        InvestmentDecision = ""
        ExecutionDecision = ""
        ClientIDCode = ""
        MiFIDID = ""
        OrderRestrictions = ""
        CancelOrigOnReject = ""
        SettlmntTyp = ""
        FutSettDate = ""
        SymbolSfx = ""
        CountryOfIssue = ""
        Issuer = ""
        CashOrderQty = ""
        PegDifference = ""
        ComplianceID = ""
        Currency = ""
        EffectiveTime = ""
        Commission = ""
        CommType = ""
        OrderCapacity = ""
        ForexReq = ""
        SettlCurrency = ""
        PositionEffect = ""
        LocateReqd = ""
        AccruedInterestAmt = ""
        CustDirectedOrder = ""
        SORIndicator = ""
        SettlMethod = ""
        AbbreviatedPrice = ""
        AvgPXIndicator = ""
        AvgPxGroupID = ""
        ClearingTradePriceType = ""
        EMM = ""
        LPRole = ""
        STPAggressorIndicator = ""
        DisclosedQtyRandIndicator = ""
        CancelOnDisconnectIndicator = ""
        PegPriceType = ""
        PegOffsetValue = ""
        DarkExecutionInstruction = ""
        OrderOrigination = ""
        UndisclosedPrice = ""
        DisplayQty = ""
        TriggerStopTimeInForce = ""
        UndisclosedIcebergType = ""
        TechnicalOrdType = ""
        PostingAction = ""
        ClearingInstruction = ""
        ConfirmFlag = ""
        ConditionalOrderFlag = ""
        FRMARAMPLP = ""
        LongClientID = ""
        SelfTradeProtectionGroup = ""

        ' Of the dialects, only EuronextOptiq writes these two groups, under count tags 539 and
        ' 2593.
        NestedParties = New GroupList(Of FIXParty)
        OrderAttributes = New GroupList(Of FIXOrderAttribute)
    End Sub

#End Region

#Region " Properties "
    ''' <summary>
    ''' Each string field holds the raw text of one FIX tag value. Nothing here converts or
    ''' range-checks them, so prices, quantities and times stay in whatever format the caller or the
    ''' wire supplied.
    ''' </summary>
    Public Account As String
    ''' <summary>
    ''' Written as tag 11 by every dialect branch, and never with the trailing True argument.
    ''' </summary>
    Public ClOrdID As String
    Public ListID As String
    Public HandlInst As String
    Public ExecInst As String
    Public OrderID As String
    ''' <summary>
    ''' Written as tag 38 by every branch. It is passed with True only in the LiffeUTP and Fidessa
    ''' branches.
    ''' </summary>
    Public OrderQty As String
    Public OrdType As String
    ''' <summary>
    ''' Written as tag 41 by every branch. It is passed with True in CFEBats, LiffeUTP and
    ''' EuronextOptiq and without it in the other branches.
    ''' </summary>
    Public OrigClOrdID As String
    ''' <summary>
    ''' Tag 44 is passed without True in the LME, NADEX and CFEBats branches and with True in the
    ''' others.
    ''' </summary>
    Public Price As String
    Public SecurityID As String
    Public Side As String
    ''' <summary>
    ''' Tag 55 appears in every branch except CFEBats, LiffeUTP and EuronextOptiq, which identify
    ''' the instrument in other ways or not at all.
    ''' </summary>
    Public Symbol As String
    Public SecurityExchange As String
    Public CFICode As String
    Public InstrumentLegs As GroupList(Of FIXInstrumentLeg)
    Public Text As String
    Public TimeInForce As String
    ''' <summary>
    ''' Tag 60 appears in every branch. Only LME passes it with True.
    ''' </summary>
    Public TransactTime As String
    Public OpenClose As String
    Public StopPx As String
    Public SecurityDesc As String
    ''' <summary>
    ''' Tag 109 is written only by the ICE branch (without True) and the CBOE branch (with True).
    ''' </summary>
    Public ClientID As String
    Public MinQty As String
    Public SecurityType As String
    Public CustomerOrFirm As String
    Public MaxShow As String
    Public ExpireDate As String
    ''' <summary>
    ''' Filled only from tag 9701 when MessageVersion is not 2. No dialect branch writes it, but it
    ''' is included in the XML.
    ''' </summary>
    Public OmnibusAccount As String
    ''' <summary>
    ''' Parsed from tags 9208 and 5002, and from tag 9702 when MessageVersion is not 2. ICE writes
    ''' it as 9208 and CME as 9702.
    ''' </summary>
    Public CtiCode As String
    ''' <summary>
    ''' Filled from tag 9706 only when MessageVersion is not 2.
    ''' </summary>
    Public FeeBilling As String
    ''' <summary>
    ''' Filled from tag 9707 only when MessageVersion is not 2. The CME branch writes it under 9707.
    ''' </summary>
    Public GiveUpFirm As String
    Public CmtaGiveupCD As String
    Public PostExecutionAllocation As String
    Public CorrelationClOrdID As String
    Public OrderQtyFlag As String
    Public OriginatorUserId As String
    Public ClearingAccount As String
    Public ClearingFirm As String
    Public AccountCode As String
    Public CustomerAccountRefId As String
    ''' <summary>
    ''' The CME branch emits this group only when it holds at least one entry.
    ''' </summary>
    Public Allocs As GroupList(Of FIXAlloc)
    Public ExecBroker As String
    Public ExDestination As String
    Public SecurityIDSource As String
    Public MaturityMonthYear As String
    Public MaturityDate As String
    Public PutOrCall As String
    Public StrikePrice As String
    Public CustOrderHandlingInst As String
    ''' <summary>
    ''' Tag 47, written only by the CBOE branch.
    ''' </summary>
    Public Rule80A As String
    Public CoveredOrUncovered As String
    Public DiscretionInst As String
    Public DiscretionOffset As String
    Public ClearingOptionalData As String
    Public MultiLegPositionEffects As String
    Public MultilegCoveredOrUncovered As String
    Public MultilegStockClearingFirm As String
    Public OrderOrigin As String
    ''' <summary>
    ''' Tag 20101, written only by the CBOE branch.
    ''' </summary>
    Public ShortSaleInidicator As String
    Public PriceType As String
    Public MaxFloor As String
    Public DiscretionMoveType As String
    Public CustomGroupID As String
    Public ManualOrderIndicator As String
    Public ExpireTime As String
    Public CustOrderCapacity As String
    Public AccountType As String
    ''' <summary>
    ''' MemoField travels as tag 9121 in the ICE branch; the separate Memo field below travels as
    ''' 5149 in the CME branch.
    ''' </summary>
    Public MemoField As String
    Public Memo As String
    ''' <summary>
    ''' The CBOE branch writes every entry after an unconditional count, Fidessa only when the list
    ''' is non-empty, and EuronextOptiq only the first entry.
    ''' </summary>
    Public TradingSessions As List(Of String)
    ''' <summary>
    ''' Shared by four dialects. ParseTag routes tags 448, 452, 447 and 2376 into its active entry.
    ''' </summary>
    Public Parties As GroupList(Of FIXParty)
    Public MarketSegmentID As String
    Public SimpleSecurityID As String
    Public TargetPartyIDSessionID As String
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public ApplSeqIndicator As String
    Public PriceValidityCheckType As String
    Public TradingSessionSubID As String
    ''' <summary>
    ''' Parsed from tags 1815 and 10051, and from 9701 when MessageVersion is 2. ICE writes it as
    ''' 9701 and LME as 10051.
    ''' </summary>
    Public TradingCapacity As String
    Public RegulatoryText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    Public TrailingDelta As String
    Public ActivationValue As String
    ''' <summary>
    ''' One field backs three tag numbers: ICE writes 9821, CME 7928 and EuronextOptiq 2362, and
    ''' ParseTag maps all three back here. If an input carries more than one of them, the last one
    ''' parsed wins.
    ''' </summary>
    Public SelfMatchPreventionID As String
    ''' <summary>
    ''' Written as 9822 by ICE and 8000 by CME. ParseTag maps both tags here.
    ''' </summary>
    Public SelfMatchPreventionInstruction As String
    Public PreTradeAnonymity As String
    Public FrequentTraderID As String
    Public StpIdentifier As String
    Public StpFlagsValue As String
    ''' <summary>
    ''' Parsed from tags 5004 and 25004, written by CFEBats as 25004, and saved in the XML under the
    ''' attribute name OperatorID rather than its field name.
    ''' </summary>
    Public OEOID As String
    Public ExpectedRemaining As String
    Public CorrespondentFirmNumber As String
    Public CmtaFirmNumber As String
    Public SubAccount As String
    Public DirectElectronicAccess As String
    Public LiquidityProvision As String
    Public ClientBranchCountry As String
    Public CommodityDerivIndicator As String
    ''' <summary>
    ''' InvestmentDecision comes from 9704 or 10048. ExecutionDecision below comes from 9705, 10049
    ''' or 20128. Each dialect's tag number lands in the same field.
    ''' </summary>
    Public InvestmentDecision As String
    Public ExecutionDecision As String
    ''' <summary>
    ''' Parsed from 20051, or from 9706 when MessageVersion is 2. ICE writes 9706 and LiffeUTP
    ''' writes 20051.
    ''' </summary>
    Public ClientIDCode As String
    Public MiFIDID As String
    Public OrderRestrictions As String
    Public CancelOrigOnReject As String
    Public SettlmntTyp As String
    Public FutSettDate As String
    Public SymbolSfx As String
    Public CountryOfIssue As String
    Public Issuer As String
    Public CashOrderQty As String
    ''' <summary>
    ''' Tag 211 fills both PegDifference and PegOffsetValue on parse. Fidessa writes 211 from
    ''' PegDifference and EuronextOptiq writes it from PegOffsetValue, so a parsed value reaches
    ''' whichever branch is later used.
    ''' </summary>
    Public PegDifference As String
    Public ComplianceID As String
    Public Currency As String
    Public EffectiveTime As String
    Public Commission As String
    Public CommType As String
    Public OrderCapacity As String
    Public ForexReq As String
    Public SettlCurrency As String
    Public PositionEffect As String
    Public LocateReqd As String
    Public AccruedInterestAmt As String
    Public CustDirectedOrder As String
    Public SORIndicator As String
    Public SettlMethod As String
    Public AbbreviatedPrice As String
    Public AvgPXIndicator As String
    Public AvgPxGroupID As String
    Public ClearingTradePriceType As String
    ''' <summary>
    ''' Tag 20020, written by the EuronextOptiq branch without True.
    ''' </summary>
    Public EMM As String
    Public LPRole As String
    Public STPAggressorIndicator As String
    Public DisclosedQtyRandIndicator As String
    Public CancelOnDisconnectIndicator As String
    Public PegPriceType As String
    Public PegOffsetValue As String
    Public DarkExecutionInstruction As String
    Public OrderOrigination As String
    Public UndisclosedPrice As String
    Public DisplayQty As String
    Public TriggerStopTimeInForce As String
    Public UndisclosedIcebergType As String
    Public TechnicalOrdType As String
    Public PostingAction As String
    Public ClearingInstruction As String
    Public ConfirmFlag As String
    Public ConditionalOrderFlag As String
    ''' <summary>
    ''' Tag 21801, written only by the EuronextOptiq branch; the name is used as it stands.
    ''' </summary>
    Public FRMARAMPLP As String
    Public LongClientID As String
    Public SelfTradeProtectionGroup As String
    ''' <summary>
    ''' Uses the same FIXParty type as Parties but with the nested tag numbers 524, 525, 538 and
    ''' 2384.
    ''' </summary>
    Public NestedParties As GroupList(Of FIXParty)
    ''' <summary>
    ''' Each entry carries a type (tag 2594) and a value (tag 2595).
    ''' </summary>
    Public OrderAttributes As GroupList(Of FIXOrderAttribute)

#End Region

#Region " Build Message Content "

    ''' <summary>
    ''' Builds the outgoing wire text in three steps: the base portion from BaseBuildMessage, then
    ''' this message's tags for the single dialect selected by MessageVersion, in the exact order
    ''' the branch lists them, and finally ASCII bytes. Each branch is self-contained, so a tag
    ''' shared by several dialects is written separately in each and may differ in position and
    ''' flag. A MessageVersion that matches no Case yields only the base portion, because the Select
    ''' has no Case Else.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()


        ' A StringBuilder collects the dozens of appends without creating a new string for each
        ' one.
        Dim sMessage As New System.Text.StringBuilder

        ' The base content is appended first, so every dialect's tags follow it.
        sMessage.Append(BaseBuildMessage)
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            ' ICE branch. Tags 9700 through 9707 carry DirectElectronicAccess, TradingCapacity,
            ' LiquidityProvision, CommodityDerivIndicator, InvestmentDecision, ExecutionDecision,
            ' ClientIDCode and MiFIDID. ParseTag reads 9701, 9702, 9706 and 9707 back into these
            ' fields only when MessageVersion is 2.
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(sMessage, "41", OrigClOrdID)
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "109", ClientID)
                AddTag(sMessage, "9139", OriginatorUserId)
                ' In this branch, tags 41, 11, 109, 9139, 21, 55, 54, 60, 38 and 40 are passed
                ' without the trailing True; every other tag carries it.
                AddTag(sMessage, "18", ExecInst, true)
                AddTag(sMessage, "21", HandlInst)
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "167", SecurityType, true)
                AddTag(sMessage, "201", PutOrCall, true)
                AddTag(sMessage, "202", StrikePrice, true)
                AddTag(sMessage, "1031", CustOrderHandlingInst, true)
                AddTag(sMessage, "210", MaxShow, true)
                ' OrdType sits after the option and display fields here, whereas most other
                ' branches place tag 40 nearer the quantity.
                AddTag(sMessage, "40", OrdType)
                AddTag(sMessage, "44", Price, true)
                AddTag(sMessage, "423", PriceType, true)
                AddTag(sMessage, "99", StopPx, true)
                AddTag(sMessage, "59", TimeInForce, true)
                AddTag(sMessage, "432", ExpireDate, true)
                AddTag(sMessage, "440", ClearingAccount, true)
                AddTag(sMessage, "439", ClearingFirm, true)
                AddTag(sMessage, "9121", MemoField, true)
                AddTag(sMessage, "9195", AccountCode, true)
                AddTag(sMessage, "9208", CtiCode, true)
                AddTag(sMessage, "9207", CustomerAccountRefId, true)
                AddTag(sMessage, "9700", DirectElectronicAccess, true)
                AddTag(sMessage, "9701", TradingCapacity, true)
                AddTag(sMessage, "9702", LiquidityProvision, true)
                AddTag(sMessage, "9703", CommodityDerivIndicator, true)
                AddTag(sMessage, "9704", InvestmentDecision, true)
                AddTag(sMessage, "9705", ExecutionDecision, true)
                AddTag(sMessage, "9706", ClientIDCode, true)
                AddTag(sMessage, "9707", MiFIDID, true)
                AddTag(sMessage, "1028", ManualOrderIndicator, True)
                AddTag(sMessage, "9821", SelfMatchPreventionID, True)
                AddTag(sMessage, "9822", SelfMatchPreventionInstruction, True)
            ' CME branch. It writes tag 9702 from CtiCode and 9707 from GiveUpFirm, the same tag
            ' numbers ICE uses for LiquidityProvision and MiFIDID. ParseTag tells the two uses
            ' apart only by MessageVersion.
            Case FIXUtil.FixMessageVersion.CME
                AddTag(sMessage, "1", Account)
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "21", HandlInst)
                AddTag(sMessage, "1031", CustOrderHandlingInst, true)
                AddTag(sMessage, "37", OrderID)
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "40", OrdType)
                AddTag(sMessage, "41", OrigClOrdID)
                AddTag(sMessage, "44", Price, true)
                AddTag(sMessage, "48", SecurityID, true)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "58", Text, true)
                AddTag(sMessage, "59", TimeInForce, true)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "77", OpenClose, true)
                AddTag(sMessage, "99", StopPx, true)
                ' SecurityDesc (107), SecurityType (167), CustomerOrFirm (204) and CtiCode (9702)
                ' are passed without True in this branch, while several other branches pass them
                ' with True.
                AddTag(sMessage, "107", SecurityDesc)
                AddTag(sMessage, "110", MinQty, true)
                AddTag(sMessage, "167", SecurityType)
                AddTag(sMessage, "204", CustomerOrFirm)
                AddTag(sMessage, "210", MaxShow, true)
                AddTag(sMessage, "432", ExpireDate, true)
                AddTag(sMessage, "9702", CtiCode)
                AddTag(sMessage, "9707", GiveUpFirm, true)
                AddTag(sMessage, "9708", CmtaGiveupCD, true)
                AddTag(sMessage, "9710", PostExecutionAllocation, true)
                ' CorrelationClOrdID and ManualOrderIndicator are passed without True here; MIAX
                ' and Fidessa pass 1028 with it.
                AddTag(sMessage, "9717", CorrelationClOrdID)
                AddTag(sMessage, "9768", OrderQtyFlag, true)
                AddTag(sMessage, "1028", ManualOrderIndicator)
                ' The allocation group is written only when Allocs has entries: first the count
                ' under 78, then one tag 79 per entry in list order. For example, two allocations
                ' produce tag 78 with count 2 followed by two tag 79 values. An empty list writes
                ' neither tag.
                If Allocs.Count > 0 Then
                    AddTag(sMessage, "78", Allocs.Count)
                    For Each oAlloc As FIXAlloc In Allocs
                        AddTag(sMessage, "79", oAlloc.AllocAccount)
                    Next
                End If
                ' These go out as 7928 and 8000, and ParseTag reads them back into the same fields
                ' it uses for ICE's 9821 and 9822.
                AddTag(sMessage, "7928", SelfMatchPreventionID, True)
                AddTag(sMessage, "8000", SelfMatchPreventionInstruction, True)
                AddTag(sMessage, "1091", PreTradeAnonymity, True)
                AddTag(sMessage, "5149", Memo, true)
                ' Average-price and clearing-price fields; among the branches, 819 and 1731 appear
                ' only here, while 1598 is also written by MIAX.
                AddTag(sMessage, "819", AvgPXIndicator, true)
                AddTag(sMessage, "1731", AvgPxGroupID, true)
                AddTag(sMessage, "1598", ClearingTradePriceType, true)
            ' LME branch. OrderID leads and carries True, whereas CME, Fidessa and T4 write tag 37
            ' without it.
            Case FIXUtil.FixMessageVersion.LME
                AddTag(sMessage, "37", OrderID, true)
                AddTag(sMessage, "41", OrigClOrdID)
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "21", HandlInst)
                ' Parties are written only when present, as the count under 453 and then each
                ' entry's 448, 452 and 447, with 447 passed with True. A FIX receiver generally
                ' starts a new group entry at the group's first tag, which makes 448 the leading
                ' tag of each entry here.
                If Parties.Count > 0 Then
                    AddTag(sMessage, "453", Parties.Count)
                    For Each oParty As FIXParty In Parties
                        AddTag(sMessage, "448", oParty.PartyID)
                        AddTag(sMessage, "452", oParty.PartyRole)
                        AddTag(sMessage, "447", oParty.PartyIDSource, true)
                    Next
                End If
                AddTag(sMessage, "18", ExecInst, true)
                AddTag(sMessage, "111", MaxFloor, true)
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "461", CFICode)
                ' Unlike the Parties group above, the leg count is written with no Count check. An
                ' empty InstrumentLegs still passes 0 under tag 10010 to AddTag, followed by no
                ' leg tags.
                AddTag(sMessage, "10010", InstrumentLegs.Count)
                ' Each leg opens with 10004 (PromptType, without True). The maturity tags 10000,
                ' 541 and 10001 follow with True.
                For Each oLeg As FIXInstrumentLeg In InstrumentLegs
                    AddTag(sMessage, "10004", oLeg.PromptType)
                    AddTag(sMessage, "10000", oLeg.MaturityRollingPrompt, true)
                    AddTag(sMessage, "541", oLeg.MaturityDate, true)
                    AddTag(sMessage, "10001", oLeg.MaturityAveragePrompt, true)
                Next
                AddTag(sMessage, "202", StrikePrice, true)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "60", TransactTime, true)
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "529", OrderRestrictions, true)
                AddTag(sMessage, "40", OrdType)
                ' Price is passed without True here, but AbbreviatedPrice (5474) right after it is
                ' passed with True.
                AddTag(sMessage, "44", Price)
                AddTag(sMessage, "5474", AbbreviatedPrice, true)
                AddTag(sMessage, "59", TimeInForce, true)
                AddTag(sMessage, "126", ExpireTime, true)
                AddTag(sMessage, "432", ExpireDate, true)
                AddTag(sMessage, "99", StopPx, true)
                AddTag(sMessage, "58", Text, true)
                AddTag(sMessage, "389", DiscretionOffset, true)
                AddTag(sMessage, "841", DiscretionMoveType, true)

                ' LME carries the decision, electronic-access, trading-capacity and branch-country
                ' fields under 10048–10052 instead of ICE's 97xx numbers. ParseTag maps both
                ' ranges into the same fields.
                AddTag(sMessage, "10048", InvestmentDecision, true)
                AddTag(sMessage, "10049", ExecutionDecision, true)
                AddTag(sMessage, "10050", DirectElectronicAccess, true)
                AddTag(sMessage, "10051", TradingCapacity, true)
                AddTag(sMessage, "10052", ClientBranchCountry, true)

                AddTag(sMessage, "20023", CommodityDerivIndicator, true)
                AddTag(sMessage, "581", AccountType, True)
            ' NADEX branch. The party entries carry only 448 and 452, with no 447. TimeInForce
            ' (59) is passed without True here, as in EuronextOptiq and T4.
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(sMessage, "41", OrigClOrdID)
                AddTag(sMessage, "11", ClOrdID)
                ' The Parties group is emitted only when non-empty, with the count under 453 ahead
                ' of the entries.
                If Parties.Count > 0 Then
                    AddTag(sMessage, "453", Parties.Count)
                    For Each oParty As FIXParty In Parties
                        AddTag(sMessage, "448", oParty.PartyID)
                        AddTag(sMessage, "452", oParty.PartyRole)
                    Next
                End If
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "40", OrdType)
                AddTag(sMessage, "44", Price)
                AddTag(sMessage, "99", StopPx, true)
                AddTag(sMessage, "59", TimeInForce)
                AddTag(sMessage, "126", ExpireTime, true)
                AddTag(sMessage, "581", AccountType, True)
                AddTag(sMessage, "582", CustOrderCapacity, True)
            ' CBOE branch. It is the only branch that writes ExecBroker (76), Rule80A (47), the
            ' 937x multileg fields, OrderOrigin (9465) and ShortSaleInidicator (20101).
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "41", OrigClOrdID)
                AddTag(sMessage, "109", ClientID, true)
                AddTag(sMessage, "76", ExecBroker)
                AddTag(sMessage, "21", HandlInst)
                AddTag(sMessage, "100", ExDestination, true)
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "48", SecurityID, true)
                AddTag(sMessage, "22", SecurityIDSource, true)
                AddTag(sMessage, "167", SecurityType)
                AddTag(sMessage, "200", MaturityMonthYear, true)
                AddTag(sMessage, "201", PutOrCall, true)
                AddTag(sMessage, "202", StrikePrice, true)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "18", ExecInst, true)
                AddTag(sMessage, "110", MinQty, true)
                AddTag(sMessage, "1", Account, true)
                AddTag(sMessage, "40", OrdType)
                AddTag(sMessage, "44", Price, true)
                AddTag(sMessage, "99", StopPx, true)
                AddTag(sMessage, "59", TimeInForce, true)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "47", Rule80A, true)
                AddTag(sMessage, "77", OpenClose, true)
                AddTag(sMessage, "203", CoveredOrUncovered, true)
                AddTag(sMessage, "204", CustomerOrFirm, true)
                ' The session count is written with no check, so an empty TradingSessions passes 0
                ' under tag 386 to AddTag and writes no 336 tags. Three sessions produce 386 with
                ' 3, then three 336 tags in list order.
                AddTag(sMessage, "386", TradingSessions.Count)
                For Each sTradingSession As String In TradingSessions
                    AddTag(sMessage, "336", sTradingSession)
                Next
                AddTag(sMessage, "388", DiscretionInst, true)
                AddTag(sMessage, "389", DiscretionOffset, true)
                AddTag(sMessage, "439", ClearingFirm, true)
                AddTag(sMessage, "440", ClearingAccount, true)
                AddTag(sMessage, "9324", ClearingOptionalData, true)
                AddTag(sMessage, "9370", MultiLegPositionEffects, true)
                AddTag(sMessage, "9371", MultilegCoveredOrUncovered, true)
                AddTag(sMessage, "9372", MultilegStockClearingFirm, true)
                AddTag(sMessage, "9465", OrderOrigin, true)
                AddTag(sMessage, "20101", ShortSaleInidicator, true)
                AddTag(sMessage, "21097", FrequentTraderID, true)
            ' CFEBats branch. PossResend is not declared in this class, and this is the only
            ' branch that writes tag 97.
            Case FIXUtil.FixMessageVersion.CFEBats
                AddTag(sMessage, "97", PossResend, true)
                AddTag(sMessage, "1", Account, True)
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "41", OrigClOrdID, True)
                AddTag(sMessage, "37", OrderID, True)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "54", Side, True)
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "40", OrdType, True)
                AddTag(sMessage, "44", Price)
                AddTag(sMessage, "99", StopPx, True)
                ' CancelOrigOnReject (9619) is written only by this branch. ManualOrderIndicator,
                ' CustOrderHandlingInst and OEOID follow without True.
                AddTag(sMessage, "9619", CancelOrigOnReject, True)
                AddTag(sMessage, "1028", ManualOrderIndicator)
                AddTag(sMessage, "1031", CustOrderHandlingInst)
                AddTag(sMessage, "25004", OEOID)
                AddTag(sMessage, "21097", FrequentTraderID, True)
            ' LiffeUTP branch. It names the instrument only through 22 and 48, passed without
            ' True, and writes no Symbol.
            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "41", OrigClOrdID, True)
                AddTag(sMessage, "37", OrderID, True)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "423", PriceType, True)
                AddTag(sMessage, "44", Price, True)
                AddTag(sMessage, "99", StopPx, True)
                AddTag(sMessage, "432", ExpireDate, True)
                AddTag(sMessage, "38", OrderQty, True)
                AddTag(sMessage, "22", SecurityIDSource)
                AddTag(sMessage, "48", SecurityID)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "40", OrdType)
                ' Client, decision and access fields use 20051, 20128 and 21017 here. ParseTag
                ' maps those tags to the same fields that other dialects fill from their own
                ' numbers.
                AddTag(sMessage, "20051", ClientIDCode, True)
                AddTag(sMessage, "20128", ExecutionDecision, True)
                AddTag(sMessage, "21017", DirectElectronicAccess, True)
            ' Fidessa branch, the longest. ListID (66), settlement, issuer, commission, currency
            ' and similar fields appear only here. OrderID, OrigClOrdID, ClOrdID, HandlInst,
            ' Symbol, Side, TransactTime and OrdType are passed without True.
            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(sMessage, "37", OrderID)
                AddTag(sMessage, "66", ListID, True)
                AddTag(sMessage, "41", OrigClOrdID)
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "1", Account, True)
                AddTag(sMessage, "63", SettlmntTyp, true)
                AddTag(sMessage, "64", FutSettDate, true)
                AddTag(sMessage, "21", HandlInst)
                AddTag(sMessage, "18", ExecInst, true)
                AddTag(sMessage, "110", MinQty, true)
                AddTag(sMessage, "111", MaxFloor, True)
                AddTag(sMessage, "100", ExDestination, true)
                ' Unlike CBOE, this branch writes the 386 count and its 336 entries only when the
                ' list is non-empty.
                If TradingSessions.Count > 0 Then
                    AddTag(sMessage, "386", TradingSessions.Count)
                    For Each sTradingSession As String In TradingSessions
                        AddTag(sMessage, "336", sTradingSession)
                    Next
                End If
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "65", SymbolSfx, true)
                AddTag(sMessage, "48", SecurityID, true)
                AddTag(sMessage, "22", SecurityIDSource, true)
                AddTag(sMessage, "461", CFICode, true)
                AddTag(sMessage, "200", MaturityMonthYear, true)
                ' This branch writes tag 541 from the top-level MaturityDate, while LME writes 541
                ' from each instrument leg.
                AddTag(sMessage, "541", MaturityDate, true)
                AddTag(sMessage, "470", CountryOfIssue, true)
                AddTag(sMessage, "202", StrikePrice, true)
                AddTag(sMessage, "207", SecurityExchange, true)
                AddTag(sMessage, "106", Issuer, true)
                AddTag(sMessage, "107", SecurityDesc, true)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "38", OrderQty, true)
                AddTag(sMessage, "152", CashOrderQty, true)
                AddTag(sMessage, "40", OrdType)
                AddTag(sMessage, "423", PriceType, true)
                AddTag(sMessage, "44", Price, true)
                AddTag(sMessage, "99", StopPx, true)
                AddTag(sMessage, "211", PegDifference, true)
                AddTag(sMessage, "388", DiscretionInst, true)
                AddTag(sMessage, "389", DiscretionOffset, true)
                AddTag(sMessage, "376", ComplianceID, true)
                AddTag(sMessage, "15", Currency, true)
                AddTag(sMessage, "59", TimeInForce, true)
                AddTag(sMessage, "168", EffectiveTime, true)
                AddTag(sMessage, "432", ExpireDate, true)
                AddTag(sMessage, "126", ExpireTime, true)
                AddTag(sMessage, "12", Commission, true)
                AddTag(sMessage, "13", CommType, true)
                AddTag(sMessage, "528", OrderCapacity, true)
                AddTag(sMessage, "121", ForexReq, true)
                AddTag(sMessage, "120", SettlCurrency, true)
                AddTag(sMessage, "58", Text, true)
                ' PositionEffect goes out under tag 77 here; the CME, CBOE, T4 and MIAX branches
                ' use 77 for OpenClose.
                AddTag(sMessage, "77", PositionEffect, true)
                AddTag(sMessage, "203", CoveredOrUncovered, true)
                AddTag(sMessage, "204", CustomerOrFirm, true)
                AddTag(sMessage, "439", ClearingFirm, true)
                AddTag(sMessage, "440", ClearingAccount, true)
                AddTag(sMessage, "114", LocateReqd, true)
                AddTag(sMessage, "159", AccruedInterestAmt, true)
                AddTag(sMessage, "1029", CustDirectedOrder, true)
                ' Fidessa orders each party entry as 448, 447, 452, all passed without True. This
                ' differs from LME's 448, 452, 447.
                If Parties.Count > 0 Then
                    AddTag(sMessage, "453", Parties.Count)
                    For Each oParty As FIXParty In Parties
                        AddTag(sMessage, "448", oParty.PartyID)
                        AddTag(sMessage, "447", oParty.PartyIDSource)
                        AddTag(sMessage, "452", oParty.PartyRole)

                    Next
                End If
                AddTag(sMessage, "7116", SORIndicator, true)
                AddTag(sMessage, "1193", SettlMethod, true)
                AddTag(sMessage, "1028", ManualOrderIndicator, true)
            ' EuronextOptiq branch. TransactTime leads, and SecurityID and SecurityIDSource
            ' identify the instrument without True. EMM (20020) follows, also without True.
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "48", SecurityID)
                AddTag(sMessage, "22", SecurityIDSource)
                AddTag(sMessage, "20020", EMM)
                AddTag(sMessage, "37", OrderID, true)
                AddTag(sMessage, "41", OrigClOrdID, true) '+++ id as root of amend chain

                'repeating group: ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                AddTag(sMessage, "453", Parties.Count)
                ' The 453 count above is written even when Parties is empty. Each entry then emits
                ' 448, 447, 452 and 2376 in that order, with none passed with True.
                For Each oParty As FIXParty In Parties
                    AddTag(sMessage, "448", oParty.PartyID)
                    AddTag(sMessage, "447", oParty.PartyIDSource)
                    AddTag(sMessage, "452", oParty.PartyRole)
                    AddTag(sMessage, "2376", oParty.PartyRoleQualifier)
                Next
                'repeating group: ------------------------------------------------------------------------

                'repeating group: ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                If NestedParties.Count > 0 Then
                    ' Nested parties get their own count, 539, and are skipped entirely when the
                    ' list is empty.
                    AddTag(sMessage, "539", NestedParties.Count)

                    ' Nested entries mirror the party layout with the tag numbers 524, 525, 538
                    ' and 2384.
                    For Each oParty As FIXParty In NestedParties
                        AddTag(sMessage, "524", oParty.PartyID)
                        AddTag(sMessage, "525", oParty.PartyIDSource)
                        AddTag(sMessage, "538", oParty.PartyRole)
                        AddTag(sMessage, "2384", oParty.PartyRoleQualifier)
                    Next
                End If
                'repeating group: ------------------------------------------------------------------------

                AddTag(sMessage, "44", Price, true)
                ' OrderQty, OrdType, Side and TimeInForce are passed without True in this branch.
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "40", OrdType)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "59", TimeInForce)
                AddTag(sMessage, "20021", LPRole, true)
                AddTag(sMessage, "6399", AccountCode, true)
                AddTag(sMessage, "21015", STPAggressorIndicator, true)
                AddTag(sMessage, "21016", DisclosedQtyRandIndicator, true)
                ' CancelOnDisconnectIndicator (21018) is the one field in this run passed without
                ' True.
                AddTag(sMessage, "21018", CancelOnDisconnectIndicator)
                AddTag(sMessage, "1094", PegPriceType, true)
                AddTag(sMessage, "211", PegOffsetValue, true)
                AddTag(sMessage, "20052", DarkExecutionInstruction, true)
                AddTag(sMessage, "1724", OrderOrigination, true)

                ' Order attributes are written as the count under 2593, then a 2594/2595 pair per
                ' entry. With two entries that is 2593 with 2, followed by two pairs.
                If OrderAttributes.Count > 0 Then
                    AddTag(sMessage, "2593", OrderAttributes.Count)
                    For Each oAttribute As FIXOrderAttribute In OrderAttributes
                        AddTag(sMessage, "2594", oAttribute.OrderAttributeType)
                        AddTag(sMessage, "2595", oAttribute.OrderAttributeValue)
                    Next
                End If

                AddTag(sMessage, "2362", SelfMatchPreventionID, true)
                AddTag(sMessage, "58", Text, true)
                AddTag(sMessage, "99", StopPx, true)
                AddTag(sMessage, "20004", UndisclosedPrice, true)
                AddTag(sMessage, "1138", DisplayQty, true)
                AddTag(sMessage, "126", ExpireTime, true)
                AddTag(sMessage, "432", ExpireDate, true)
                ' Only the first trading session is sent, under tag 336 with no 386 count. A list
                ' of three sessions therefore produces a single 336 tag carrying the first one.
                If TradingSessions.Count > 0 Then AddTag(sMessage, "336", TradingSessions(0), true)
                AddTag(sMessage, "20175", TriggerStopTimeInForce, true)
                AddTag(sMessage, "20005", UndisclosedIcebergType, true)
                AddTag(sMessage, "1", Account, true) '+ customer account when staging assets for settlement
                AddTag(sMessage, "21804", LongClientID, true)
                AddTag(sMessage, "9941", TechnicalOrdType, true)
                AddTag(sMessage, "7443", PostingAction, true)
                AddTag(sMessage, "577", ClearingInstruction, true)
                AddTag(sMessage, "9930", ConfirmFlag, true)
                AddTag(sMessage, "21800", ConditionalOrderFlag, true)
                AddTag(sMessage, "21801", FRMARAMPLP, true)
            ' T4 branch. SecurityExchange (207) is written only here and by Fidessa; here it is
            ' passed without True.
            Case FIXUtil.FixMessageVersion.T4

                AddTag(sMessage, "1", Account)
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "41", OrigClOrdID)
                AddTag(sMessage, "37", OrderID)
                AddTag(sMessage, "48", SecurityID)
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "207", SecurityExchange)
                AddTag(sMessage, "107", SecurityDesc, true)
                AddTag(sMessage, "54", Side)
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "110", MinQty, true)
                AddTag(sMessage, "210", MaxShow, true)
                AddTag(sMessage, "40", OrdType)
                AddTag(sMessage, "44", Price, true)
                AddTag(sMessage, "99", StopPx, true)
                AddTag(sMessage, "201", PutOrCall, true)
                AddTag(sMessage, "202", StrikePrice, true)
                AddTag(sMessage, "200", MaturityMonthYear, true)
                AddTag(sMessage, "59", TimeInForce)
                AddTag(sMessage, "432", ExpireDate, true)
                AddTag(sMessage, "167", SecurityType)
                AddTag(sMessage, "21", HandlInst)
                AddTag(sMessage, "58", Text, true)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "77", OpenClose, true)
                AddTag(sMessage, "204", CustomerOrFirm, true)
                AddTag(sMessage, "1028", ManualOrderIndicator, true)
                ' TrailingDelta (10100) and ActivationValue (10103) are written only by this
                ' branch.
                AddTag(sMessage, "10100", TrailingDelta, true)
                AddTag(sMessage, "10103", ActivationValue, true)
            ' MIAX branch. It passes most fields with True; only ClOrdID, OrderQty, OrigClOrdID,
            ' Symbol and TransactTime are passed without it.
            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(sMessage, "11", ClOrdID)
                AddTag(sMessage, "38", OrderQty)
                AddTag(sMessage, "40", OrdType, True)
                AddTag(sMessage, "41", OrigClOrdID)
                AddTag(sMessage, "44", Price, True)
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "59", TimeInForce, True)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "77", OpenClose, True)
                AddTag(sMessage, "99", StopPx, True)
                AddTag(sMessage, "204", CustomerOrFirm, True)
                AddTag(sMessage, "432", ExpireDate, True)
                AddTag(sMessage, "1028", ManualOrderIndicator, True)
                AddTag(sMessage, "1031", CustOrderHandlingInst, True)
                AddTag(sMessage, "1598", ClearingTradePriceType, True)
                ' CustomGroupID (7699) and SelfTradeProtectionGroup (9928) are written only by
                ' this branch.
                AddTag(sMessage, "7699", CustomGroupID, True)
                AddTag(sMessage, "9928", SelfTradeProtectionGroup, True)
        End Select
        ' Encoding.ASCII replaces every character outside the ASCII range with '?', so non-ASCII
        ' text in any field is not sent as typed.
        Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString)

    End Function


#End Region

#Region " Parse Message Content "

    ''' <summary>
    ''' Handles one incoming tag/value pair per call and returns whether the tag was recognised.
    ''' MsgFIXBase is asked first, so a tag it claims never reaches this Select. Values are stored
    ''' as they arrive, so a tag seen twice keeps its last value. The exceptions are the
    ''' repeating-group tags, which go to the active group entry, and tag 336, which is appended.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' The base class claims its own tags first; a True from it ends the call here.
        If MyBase.ParseTag(piTag, psValue) Then Return True

        Select Case piTag
            Case 1
                Account = psValue
            Case 11
                ClOrdID = psValue
            Case 21
                HandlInst = psValue
            Case 18
                ExecInst = psValue
            Case 37
                OrderID = psValue
            Case 38
                OrderQty = psValue
            Case 40
                OrdType = psValue
            Case 41
                OrigClOrdID = psValue

            Case 44
                Price = psValue
            Case 5474
                AbbreviatedPrice = psValue
            Case 48
                SecurityID = psValue
            Case 54
                Side = psValue
            Case 55
                Symbol = psValue

            Case 66
                ListID = psValue

            Case 207
                SecurityExchange = psValue

            Case 461
                CFICode = psValue

            ' Leg tags are routed into the entry that InstrumentLegs.GetActive returns for this
            ' tag number, not into top-level fields.
            Case 10004
                InstrumentLegs.GetActive(piTag).PromptType = psValue
            Case 10000
                InstrumentLegs.GetActive(piTag).MaturityRollingPrompt = psValue
            Case 541
                InstrumentLegs.GetActive(piTag).MaturityDate = psValue
            Case 10001
                InstrumentLegs.GetActive(piTag).MaturityAveragePrompt = psValue

            Case 58
                Text = psValue
            Case 59
                TimeInForce = psValue
            Case 60
                TransactTime = psValue
            Case 77
                OpenClose = psValue
            Case 99
                StopPx = psValue
            Case 107
                SecurityDesc = psValue
            Case 109
                ClientID = psValue
            Case 110
                MinQty = psValue
            Case 167
                SecurityType = psValue
            Case 204
                CustomerOrFirm = psValue
            Case 210
                MaxShow = psValue
            Case 432
                ExpireDate = psValue
            Case 9208
                CtiCode = psValue
            Case 9700
                DirectElectronicAccess = psValue
            Case 9701
                ' Tags 9701, 9702, 9706 and 9707 mean different fields depending on
                ' MessageVersion. When it is 2 they are read as the ICE branch writes them
                ' (TradingCapacity, LiquidityProvision, ClientIDCode, MiFIDID). Otherwise they
                ' become OmnibusAccount, CtiCode, FeeBilling and GiveUpFirm, matching CME's use of
                ' 9702 and 9707.
                If MessageVersion = 2 Then
                    TradingCapacity = psValue
                Else
                    OmnibusAccount = psValue
                End If
            Case 9702
                If MessageVersion = 2 Then
                    LiquidityProvision = psValue
                Else
                    CtiCode = psValue
                End If
            Case 9703
                CommodityDerivIndicator = psValue
            Case 9704
                InvestmentDecision = psValue
            Case 9705
                ExecutionDecision = psValue
            Case 9706
                If MessageVersion = 2 Then
                    ClientIDCode = psValue
                Else
                    FeeBilling = psValue
                End If
            Case 9707
                If MessageVersion = 2 Then
                    MiFIDID = psValue
                Else
                    GiveUpFirm = psValue
                End If
            Case 9708
                CmtaGiveupCD = psValue
            Case 9710
                PostExecutionAllocation = psValue
            Case 9717
                CorrelationClOrdID = psValue
            Case 9768
                OrderQtyFlag = psValue
            Case 9139
                OriginatorUserId = psValue
            Case 440
                ClearingAccount = psValue
            Case 439
                ClearingFirm = psValue
            Case 9195
                AccountCode = psValue
            Case 9207
                CustomerAccountRefId = psValue
            Case 79
                ' Each 79 sets AllocAccount on the entry Allocs.GetActive returns. The count tag
                ' 78 is ignored further down.
                Allocs.GetActive(piTag).AllocAccount = psValue
            Case 76
                ExecBroker = psValue
            Case 100
                ExDestination = psValue
            Case 22
                SecurityIDSource = psValue
            Case 200
                MaturityMonthYear = psValue
            Case 201
                PutOrCall = psValue
            Case 202
                StrikePrice = psValue
            Case 47
                Rule80A = psValue
            Case 203
                CoveredOrUncovered = psValue
            Case 336
                ' Appended rather than assigned, so every 336 in the input becomes an entry, in
                ' arrival order. A second parse without InitMessageData adds to the entries
                ' already there.
                TradingSessions.Add(psValue)


            Case 388
                DiscretionInst = psValue
            Case 389
                DiscretionOffset = psValue
            Case 9324
                ClearingOptionalData = psValue
            Case 9370
                MultiLegPositionEffects = psValue
            Case 9371
                MultilegCoveredOrUncovered = psValue
            Case 9372
                MultilegStockClearingFirm = psValue
            Case 9465
                OrderOrigin = psValue
            Case 20101
                ShortSaleInidicator = psValue
            Case 21097
                FrequentTraderID = psValue
            Case 1028
                ManualOrderIndicator = psValue
            Case 1031
                CustOrderHandlingInst = psValue
            Case 448
                ' Party tags 448, 452, 447 and 2376 all go to the entry Parties.GetActive picks
                ' for the tag, mirroring the order the build branches write them.
                Parties.GetActive(piTag).PartyID = psValue
            Case 452
                Parties.GetActive(piTag).PartyRole = psValue
            Case 447
                Parties.GetActive(piTag).PartyIDSource = psValue
            Case 2376
                Parties.GetActive(piTag).PartyRoleQualifier = psValue


            Case 423
                PriceType = psValue
            Case 126
                ExpireTime = psValue
            Case 581
                AccountType = psValue
            Case 582
                CustOrderCapacity = psValue
            Case 9121
                MemoField = psValue
            Case 5149
                Memo = psValue
            Case 111
                MaxFloor = psValue
            Case 841
                DiscretionMoveType = psValue
            Case 1300
                MarketSegmentID = psValue
            Case 30048
                SimpleSecurityID = psValue
            Case 20655
                TargetPartyIDSessionID = psValue
            Case 20096
                PartyIDTakeUpTradingFirm = psValue
            Case 20013
                PartyIDOrderOriginationFirm = psValue
            Case 20032
                PartyIDBeneficiary = psValue
            Case 28703
                ApplSeqIndicator = psValue
            Case 28710
                PriceValidityCheckType = psValue
            Case 625
                TradingSessionSubID = psValue
            Case 1815
                TradingCapacity = psValue
            Case 25015
                RegulatoryText = psValue
            Case 25007
                FreeText1 = psValue
            Case 25008
                FreeText2 = psValue
            Case 25009
                FreeText3 = psValue
            Case 10100
                TrailingDelta = psValue
            Case 10103
                ActivationValue = psValue
            ' Three tag numbers feed one field, so a message from ICE (9821), CME (7928) or
            ' EuronextOptiq (2362) fills the same SelfMatchPreventionID.
            Case 9821, 7928, 2362
                SelfMatchPreventionID = psValue
            Case 9822, 8000
                SelfMatchPreventionInstruction = psValue
            Case 1091
                PreTradeAnonymity = psValue
            Case 5000
                StpIdentifier = psValue
            Case 5001
                StpFlagsValue = psValue
            Case 5002
                ' Tag 5002 is a further source for CtiCode, alongside 9208 and, when
                ' MessageVersion is not 2, 9702.
                CtiCode = psValue
            Case 5004
                OEOID = psValue
            Case 5038
                ExpectedRemaining = psValue
            Case 5109
                CorrespondentFirmNumber = psValue
            Case 5439
                CmtaFirmNumber = psValue
            Case 5440
                SubAccount = psValue
            Case 529
                OrderRestrictions = psValue
            Case 10048
                InvestmentDecision = psValue
            Case 10049
                ExecutionDecision = psValue
            Case 10050
                DirectElectronicAccess = psValue
            Case 10051
                TradingCapacity = psValue
            Case 10052
                ClientBranchCountry = psValue
            Case 20023
                CommodityDerivIndicator = psValue
            Case 20051
                ClientIDCode = psValue
            Case 20128
                ExecutionDecision = psValue
            Case 21017
                DirectElectronicAccess = psValue
            Case 9619
                CancelOrigOnReject = psValue
            Case 25004
                OEOID = psValue
            Case 63 'SettlmntTyp 63
                SettlmntTyp = psValue
            Case 64 'FutSettDate 64
                FutSettDate = psValue
            Case 65 'SymbolSfx 65
                SymbolSfx = psValue
            Case 470 'CountryOfIssue 470
                CountryOfIssue = psValue
            Case 106 'Issuer 106
                Issuer = psValue
            Case 152 'CashOrderQty 152
                CashOrderQty = psValue
            ' Both peg fields receive the value because Fidessa builds tag 211 from PegDifference
            ' and EuronextOptiq builds it from PegOffsetValue.
            Case 211 'PegDifference 211
                PegDifference = psValue
                PegOffsetValue = psValue
            Case 376 'ComplianceID 376
                ComplianceID = psValue
            Case 15 'Currency 15
                Currency = psValue
            Case 168 'EffectiveTime 168
                EffectiveTime = psValue
            Case 12 'Commission 12
                Commission = psValue
            Case 13 'CommType 13
                CommType = psValue
            Case 528 'OrderCapacity 528
                OrderCapacity = psValue
            Case 121 'ForexReq 121
                ForexReq = psValue
            Case 120 'SettlCurrency 120
                SettlCurrency = psValue
            Case 114 'LocateReqd 114
                LocateReqd = psValue
            Case 159 'AccruedInterestAmt 159
                AccruedInterestAmt = psValue
            Case 1029 'CustDirectedOrder 1029
                CustDirectedOrder = psValue
            Case 7116 'SORIndicator 7116
                SORIndicator = psValue
            Case 1193 'SettlMethod 1193
                SettlMethod = psValue
            Case 819 'AvgPXIndicator 819
                AvgPXIndicator = psValue
            Case 1731 'AvgPxGroupID 1731
                AvgPxGroupID = psValue
            Case 1598 'ClearingTradePriceType 1598
                ClearingTradePriceType = psValue
            Case 20020 'EMM 20020
                EMM = psValue
            Case 20021 'LPRole 20021
                LPRole = psValue
            Case 21015 'STPAggressorIndicator 21015
                STPAggressorIndicator = psValue
            Case 21016 'DisclosedQtyRandIndicator 21016
                DisclosedQtyRandIndicator = psValue
            Case 21018 'CancelOnDisconnectIndicator 21018
                CancelOnDisconnectIndicator = psValue
            Case 1094 'PegPriceType 1094
                PegPriceType = psValue
            Case 20052 'DarkExecutionInstruction 20052
                DarkExecutionInstruction = psValue
            Case 1724 'OrderOrigination 1724
                OrderOrigination = psValue
            Case 20004 'UndisclosedPrice 20004
                UndisclosedPrice = psValue
            Case 1138 'DisplayQty 1138
                DisplayQty = psValue
            Case 20175 'TriggerStopTimeInForce 20175
                TriggerStopTimeInForce = psValue
            Case 20005 'UndisclosedIcebergType 20005
                UndisclosedIcebergType = psValue
            Case 9941 'TechnicalOrdType 9941
                TechnicalOrdType = psValue
            Case 7443 'PostingAction 7443
                PostingAction = psValue
            Case 577 'ClearingInstruction 577
                ClearingInstruction = psValue
            Case 9930 'ConfirmFlag 9930
                ConfirmFlag = psValue
            Case 21800 'ConditionalOrderFlag 21800
                ConditionalOrderFlag = psValue
            Case 21801 'FRMARAMPLP 21801
                FRMARAMPLP = psValue
            Case 21804 'LongClientID 21804
                LongClientID = psValue
            Case 6399
                AccountCode = psValue
            Case 9928 'SelfTradeProtectionGroup 9928
                SelfTradeProtectionGroup = psValue
            Case 524
                ' Nested party tags use NestedParties.GetActive, keeping them apart from the
                ' Parties entries filled by 448, 447, 452 and 2376.
                NestedParties.GetActive(piTag).PartyID = psValue
            Case 525
                NestedParties.GetActive(piTag).PartyIDSource = psValue
            Case 538
                NestedParties.GetActive(piTag).PartyRole = psValue
            Case 2384
                NestedParties.GetActive(piTag).PartyRoleQualifier = psValue

            Case 2594
                ' Attribute type and value tags go to the entry OrderAttributes.GetActive returns.
                OrderAttributes.GetActive(piTag).OrderAttributeType = psValue
            Case 2595
                OrderAttributes.GetActive(piTag).OrderAttributeValue = psValue
            Case 7699
                CustomGroupID = psValue
            ' Group count tags are accepted but not stored: the recognised-tag result is returned
            ' and the value is dropped. Group size comes from the entries the member tags create,
            ' and BuildMessageBytes writes a fresh Count. For example, 453 with 2 followed by two
            ' party entries leaves the 2 itself unused.
            Case 78, 386, 453, 539, 2593, 10010
            Case Else
                ' Any tag neither the base nor this Select recognises is reported as unhandled.
                Return False
        End Select

        ' Every matched case, including the count tags, reaches this point and reports the tag as
        ' handled.
        Return True
    End Function

#End Region

#Region " XML Handling "


    ''' <summary>
    ''' Builds a fresh XmlDocument whose root element is named after MessageType, adds the base
    ''' attributes, then this message's fields as attributes and its groups as child elements. It
    ''' returns the root's OuterXml. Unlike BuildMessageBytes it does not consult MessageVersion, so
    ''' fields of every dialect are written.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New XmlDocument
        ' The root element is created in the empty namespace and named by MessageType's ToString.
        Dim oMessage As XmlNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oMessage)

        ' Base attributes go on the same root element before the fields of this class.
        SaveBaseAttributes(oMessage)

        ' Attribute names match the field names, with one exception: OEOID is saved as OperatorID.
        XMLUtil.SaveAttribute(oMessage, "Account", Account)
        XMLUtil.SaveAttribute(oMessage, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(oMessage, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oMessage, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oMessage, "ListID", ListID)
        XMLUtil.SaveAttribute(oMessage, "HandlInst", HandlInst)
        XMLUtil.SaveAttribute(oMessage, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(oMessage, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(oMessage, "OrdType", OrdType)
        XMLUtil.SaveAttribute(oMessage, "PriceType", PriceType)
        XMLUtil.SaveAttribute(oMessage, "Price", Price)
        XMLUtil.SaveAttribute(oMessage, "AbbreviatedPrice", AbbreviatedPrice)
        XMLUtil.SaveAttribute(oMessage, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oMessage, "Side", Side)
        XMLUtil.SaveAttribute(oMessage, "Symbol", Symbol)
        XMLUtil.SaveAttribute(oMessage, "SecurityExchange", SecurityExchange)
        XMLUtil.SaveAttribute(oMessage, "CFICode", CFICode)
        ' Each leg adds its own XML to the root through FIXInstrumentLeg.AddMessageXML. Attributes
        ' and child elements are kept separately in XML, so interleaving these calls with the
        ' attribute calls does not mix them.
        For Each oLeg As FIXInstrumentLeg In InstrumentLegs
            oLeg.AddMessageXML(oMessage)
        Next
        XMLUtil.SaveAttribute(oMessage, "Text", Text)
        XMLUtil.SaveAttribute(oMessage, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute(oMessage, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(oMessage, "OpenClose", OpenClose)
        XMLUtil.SaveAttribute(oMessage, "StopPx", StopPx)
        XMLUtil.SaveAttribute(oMessage, "SecurityDesc", SecurityDesc)
        XMLUtil.SaveAttribute(oMessage, "ClientID", ClientID)
        XMLUtil.SaveAttribute(oMessage, "MinQty", MinQty)
        XMLUtil.SaveAttribute(oMessage, "SecurityType", SecurityType)
        XMLUtil.SaveAttribute(oMessage, "CustomerOrFirm", CustomerOrFirm)
        XMLUtil.SaveAttribute(oMessage, "MaxShow", MaxShow)
        XMLUtil.SaveAttribute(oMessage, "MaxFloor", MaxFloor)
        XMLUtil.SaveAttribute(oMessage, "ExpireDate", ExpireDate)
        XMLUtil.SaveAttribute(oMessage, "OmnibusAccount", OmnibusAccount)
        XMLUtil.SaveAttribute(oMessage, "CtiCode", CtiCode)
        XMLUtil.SaveAttribute(oMessage, "FeeBilling", FeeBilling)
        XMLUtil.SaveAttribute(oMessage, "GiveUpFirm", GiveUpFirm)
        XMLUtil.SaveAttribute(oMessage, "CmtaGiveupCD", CmtaGiveupCD)
        XMLUtil.SaveAttribute(oMessage, "PostExecutionAllocation", PostExecutionAllocation)
        XMLUtil.SaveAttribute(oMessage, "CorrelationClOrdID", CorrelationClOrdID)
        XMLUtil.SaveAttribute(oMessage, "OrderQtyFlag", OrderQtyFlag)
        XMLUtil.SaveAttribute(oMessage, "OriginatorUserId", OriginatorUserId)
        XMLUtil.SaveAttribute(oMessage, "ClearingAccount", ClearingAccount)
        XMLUtil.SaveAttribute(oMessage, "ClearingFirm", ClearingFirm)
        XMLUtil.SaveAttribute(oMessage, "AccountCode", AccountCode)
        XMLUtil.SaveAttribute(oMessage, "CustomerAccountRefId", CustomerAccountRefId)
        XMLUtil.SaveAttribute(oMessage, "ExecBroker", ExecBroker)
        XMLUtil.SaveAttribute(oMessage, "ExDestination", ExDestination)
        XMLUtil.SaveAttribute(oMessage, "SecurityIDSource", SecurityIDSource)
        XMLUtil.SaveAttribute(oMessage, "MaturityMonthYear", MaturityMonthYear)
        XMLUtil.SaveAttribute(oMessage, "MaturityDate", MaturityDate)
        XMLUtil.SaveAttribute(oMessage, "PutOrCall", PutOrCall)
        XMLUtil.SaveAttribute(oMessage, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(oMessage, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(oMessage, "Rule80A", Rule80A)
        XMLUtil.SaveAttribute(oMessage, "CoveredOrUncovered", CoveredOrUncovered)
        XMLUtil.SaveAttribute(oMessage, "DiscretionInst", DiscretionInst)
        XMLUtil.SaveAttribute(oMessage, "DiscretionOffset", DiscretionOffset)
        XMLUtil.SaveAttribute(oMessage, "DiscretionMoveType", DiscretionMoveType)
        XMLUtil.SaveAttribute(oMessage, "ClearingOptionalData", ClearingOptionalData)
        XMLUtil.SaveAttribute(oMessage, "MultiLegPositionEffects", MultiLegPositionEffects)
        XMLUtil.SaveAttribute(oMessage, "MultilegCoveredOrUncovered", MultilegCoveredOrUncovered)
        XMLUtil.SaveAttribute(oMessage, "MultilegStockClearingFirm", MultilegStockClearingFirm)
        XMLUtil.SaveAttribute(oMessage, "OrderOrigin", OrderOrigin)
        XMLUtil.SaveAttribute(oMessage, "ShortSaleInidicator", ShortSaleInidicator)
        XMLUtil.SaveAttribute(oMessage, "ManualOrderIndicator", ManualOrderIndicator)
        XMLUtil.SaveAttribute(oMessage, "ExpireTime", ExpireTime)
        XMLUtil.SaveAttribute(oMessage, "CustOrderCapacity", CustOrderCapacity)
        XMLUtil.SaveAttribute(oMessage, "AccountType", AccountType)
        XMLUtil.SaveAttribute(oMessage, "MemoField", MemoField)
        XMLUtil.SaveAttribute(oMessage, "Memo", Memo)
        XMLUtil.SaveAttribute(oMessage, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oMessage, "SimpleSecurityID", SimpleSecurityID)
        XMLUtil.SaveAttribute(oMessage, "TargetPartyIDSessionID", TargetPartyIDSessionID)
        XMLUtil.SaveAttribute(oMessage, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(oMessage, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(oMessage, "PartyIDBeneficiary", PartyIDBeneficiary)
        XMLUtil.SaveAttribute(oMessage, "ApplSeqIndicator", ApplSeqIndicator)
        XMLUtil.SaveAttribute(oMessage, "PriceValidityCheckType", PriceValidityCheckType)
        XMLUtil.SaveAttribute(oMessage, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute(oMessage, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(oMessage, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute(oMessage, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(oMessage, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(oMessage, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(oMessage, "TrailingDelta", TrailingDelta)
        XMLUtil.SaveAttribute(oMessage, "ActivationValue", ActivationValue)
        XMLUtil.SaveAttribute(oMessage, "SelfMatchPreventionID", SelfMatchPreventionID)
        XMLUtil.SaveAttribute(oMessage, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction)
        XMLUtil.SaveAttribute(oMessage, "PreTradeAnonymity", PreTradeAnonymity)
        XMLUtil.SaveAttribute(oMessage, "FrequentTraderID", FrequentTraderID)
        XMLUtil.SaveAttribute(oMessage, "StpIdentifier", StpIdentifier)
        XMLUtil.SaveAttribute(oMessage, "StpFlagsValue", StpFlagsValue)
        ' OEOID is stored under the name OperatorID, so a reader of this XML must look for that
        ' attribute name.
        XMLUtil.SaveAttribute(oMessage, "OperatorID", OEOID)
        XMLUtil.SaveAttribute(oMessage, "ExpectedRemaining", ExpectedRemaining)
        XMLUtil.SaveAttribute(oMessage, "CorrespondentFirmNumber", CorrespondentFirmNumber)
        XMLUtil.SaveAttribute(oMessage, "CmtaFirmNumber", CmtaFirmNumber)
        XMLUtil.SaveAttribute(oMessage, "SubAccount", SubAccount)
        XMLUtil.SaveAttribute(oMessage, "DirectElectronicAccess", DirectElectronicAccess)
        XMLUtil.SaveAttribute(oMessage, "LiquidityProvision", LiquidityProvision)
        XMLUtil.SaveAttribute(oMessage, "ClientBranchCountry", ClientBranchCountry)
        XMLUtil.SaveAttribute(oMessage, "CommodityDerivIndicator", CommodityDerivIndicator)
        XMLUtil.SaveAttribute(oMessage, "InvestmentDecision", InvestmentDecision)
        XMLUtil.SaveAttribute(oMessage, "ExecutionDecision", ExecutionDecision)
        XMLUtil.SaveAttribute(oMessage, "ClientIDCode", ClientIDCode)
        XMLUtil.SaveAttribute(oMessage, "MiFIDID", MiFIDID)
        XMLUtil.SaveAttribute(oMessage, "OrderRestrictions", OrderRestrictions)
        XMLUtil.SaveAttribute(oMessage, "CancelOrigOnReject", CancelOrigOnReject)
        ' Allocation entries write themselves through FIXAlloc.AddMessageXML directly under the
        ' root.
        For Each oAlloc As FIXAlloc In Allocs
            oAlloc.AddMessageXML(oMessage)
        Next
        Dim sTradingSession As String
        Dim oNode As XmlNode
        ' Each session becomes its own TradingSession element carrying an attribute of the same
        ' name. Two sessions give two sibling elements, and an empty list gives none.
        For Each sTradingSession In TradingSessions
            oNode = oDoc.CreateNode(XmlNodeType.Element, "TradingSession", "")
            oMessage.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "TradingSession", sTradingSession)
        Next
        ' Party entries are added straight under the root, with no wrapper element.
        For Each oParty As FIXParty In Parties
            oParty.AddMessageXML(oMessage)
        Next
        XMLUtil.SaveAttribute(oMessage, "SettlmntTyp", SettlmntTyp)
        XMLUtil.SaveAttribute(oMessage, "FutSettDate", FutSettDate)
        XMLUtil.SaveAttribute(oMessage, "SymbolSfx", SymbolSfx)
        XMLUtil.SaveAttribute(oMessage, "CountryOfIssue", CountryOfIssue)
        XMLUtil.SaveAttribute(oMessage, "Issuer", Issuer)
        XMLUtil.SaveAttribute(oMessage, "CashOrderQty", CashOrderQty)
        XMLUtil.SaveAttribute(oMessage, "PegDifference", PegDifference)
        XMLUtil.SaveAttribute(oMessage, "ComplianceID", ComplianceID)
        XMLUtil.SaveAttribute(oMessage, "Currency", Currency)
        XMLUtil.SaveAttribute(oMessage, "EffectiveTime", EffectiveTime)
        XMLUtil.SaveAttribute(oMessage, "Commission", Commission)
        XMLUtil.SaveAttribute(oMessage, "CommType", CommType)
        XMLUtil.SaveAttribute(oMessage, "OrderCapacity", OrderCapacity)
        XMLUtil.SaveAttribute(oMessage, "ForexReq", ForexReq)
        XMLUtil.SaveAttribute(oMessage, "SettlCurrency", SettlCurrency)
        XMLUtil.SaveAttribute(oMessage, "PositionEffect", PositionEffect)
        XMLUtil.SaveAttribute(oMessage, "LocateReqd", LocateReqd)
        XMLUtil.SaveAttribute(oMessage, "AccruedInterestAmt", AccruedInterestAmt)
        XMLUtil.SaveAttribute(oMessage, "CustDirectedOrder", CustDirectedOrder)
        XMLUtil.SaveAttribute(oMessage, "SORIndicator", SORIndicator)
        XMLUtil.SaveAttribute(oMessage, "SettlMethod", SettlMethod)
        XMLUtil.SaveAttribute(oMessage, "AvgPXIndicator", AvgPXIndicator)
        XMLUtil.SaveAttribute(oMessage, "AvgPxGroupID", AvgPxGroupID)
        XMLUtil.SaveAttribute(oMessage, "ClearingTradePriceType", ClearingTradePriceType)
        XMLUtil.SaveAttribute(oMessage, "EMM", EMM)
        XMLUtil.SaveAttribute(oMessage, "LPRole", LPRole)
        XMLUtil.SaveAttribute(oMessage, "STPAggressorIndicator", STPAggressorIndicator)
        XMLUtil.SaveAttribute(oMessage, "DisclosedQtyRandIndicator", DisclosedQtyRandIndicator)
        XMLUtil.SaveAttribute(oMessage, "CancelOnDisconnectIndicator", CancelOnDisconnectIndicator)
        XMLUtil.SaveAttribute(oMessage, "PegPriceType", PegPriceType)
        XMLUtil.SaveAttribute(oMessage, "PegOffsetValue", PegOffsetValue)
        XMLUtil.SaveAttribute(oMessage, "DarkExecutionInstruction", DarkExecutionInstruction)
        XMLUtil.SaveAttribute(oMessage, "OrderOrigination", OrderOrigination)
        XMLUtil.SaveAttribute(oMessage, "UndisclosedPrice", UndisclosedPrice)
        XMLUtil.SaveAttribute(oMessage, "DisplayQty", DisplayQty)
        XMLUtil.SaveAttribute(oMessage, "TriggerStopTimeInForce", TriggerStopTimeInForce)
        XMLUtil.SaveAttribute(oMessage, "UndisclosedIcebergType", UndisclosedIcebergType)
        XMLUtil.SaveAttribute(oMessage, "TechnicalOrdType", TechnicalOrdType)
        XMLUtil.SaveAttribute(oMessage, "PostingAction", PostingAction)
        XMLUtil.SaveAttribute(oMessage, "ClearingInstruction", ClearingInstruction)
        XMLUtil.SaveAttribute(oMessage, "ConfirmFlag", ConfirmFlag)
        XMLUtil.SaveAttribute(oMessage, "ConditionalOrderFlag", ConditionalOrderFlag)
        XMLUtil.SaveAttribute(oMessage, "FRMARAMPLP", FRMARAMPLP)
        XMLUtil.SaveAttribute(oMessage, "LongClientID", LongClientID)
        XMLUtil.SaveAttribute(oMessage, "CustomGroupID", CustomGroupID)
        XMLUtil.SaveAttribute(oMessage, "SelfTradeProtectionGroup", SelfTradeProtectionGroup)
        ' Nested parties go inside a NestedPartyIDs wrapper, created only when there is at least
        ' one. This keeps them apart from the Parties entries that the same FIXParty.AddMessageXML
        ' writes directly under the root.
        If NestedParties.Count > 0 Then
            Dim oNestedParties As XmlNode = oDoc.CreateNode(XmlNodeType.Element, "NestedPartyIDs", "")
            oMessage.AppendChild(oNestedParties)
            For Each oParty As FIXParty In NestedParties
                oParty.AddMessageXML(oNestedParties)
            Next
        End If
        ' Order attributes get an OrderAttributes wrapper only when the list is non-empty, so an
        ' empty list leaves no element behind.
        If OrderAttributes.Count > 0 Then
            Dim oAttributes As XmlNode = oDoc.CreateNode(XmlNodeType.Element, "OrderAttributes", "")
            oMessage.AppendChild(oAttributes)
            For Each oAttribute As FIXOrderAttribute In OrderAttributes
                oAttribute.AddMessageXML(oAttributes)
            Next
        End If

        ' Returns the root element's OuterXml, which contains only the element markup and no XML
        ' declaration.
        Return oMessage.OuterXml

    End Function


#End Region

End Class
