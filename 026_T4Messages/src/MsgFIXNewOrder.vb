' Holds one FIX new-order message as a flat set of string fields plus several repeating groups,
' and converts it between that object form, a venue-specific FIX tag stream and an XML rendering.
' InitMessageData resets the fields to empty strings and empty lists. ParseTag then fills them one
' incoming tag at a time, with a few tags routed by the numeric MessageVersion and several tag
' numbers sharing one field. BuildMessageBytes appends, after the base header text, the tags of
' the layout MessageVersion selects, and BuildMessageXML writes the same state as attributes and
' child elements of one root element. The collections must exist before ParseTag runs, because
' group tags add to them or look up entries in them.
Imports System.Text
Imports T4.Extensions
Imports T4Definitions
''' <summary>
''' Only the order body lives here: header setup, header output, header parsing and header XML
''' attributes go through BaseInitMessageData, BaseBuildMessage, MyBase.ParseTag and
''' SaveBaseAttributes.
''' </summary>
Public Class MsgFIXNewOrder
	Inherits MsgFIXBase

	''' <summary>
	''' Written as tag 1 by the CME, CBOE, CFEBats, LiffeUTP, Fidessa, T4 and MIAX layouts. When
	''' MessageVersion is 38, an incoming tag 1 goes to the active Sides entry instead and this
	''' field stays empty.
	''' </summary>
	Public Account As String
	''' <summary>
	''' Every layout in BuildMessageBytes writes this as tag 11, so it is the one order field each
	''' venue receives.
	''' </summary>
	Public ClOrdID As String
	Public HandlInst As String
	Public ExecInst As String
	Public OrderQty As String
	Public OrdType As String
	Public Price As String
	Public SecurityID As String
	''' <summary>
	''' Order-level side, tag 54. When MessageVersion is 38, ParseTag puts tag 54 on the active
	''' Sides entry instead, and the EuronextOptiq layout writes side only inside the Sides group.
	''' </summary>
	Public Side As String
	Public PositionEffect As String
	Public Symbol As String
	Public CFICode As String
	''' <summary>
	''' Only the LME layout writes legs. ParseTag fills them from tags 10004, 10000, 541 and 10001,
	''' and tag 541 always goes to a leg, never to the order-level MaturityDate.
	''' </summary>
	Public InstrumentLegs As GroupList(Of FIXInstrumentLeg)
	Public Text As String
	Public TimeInForce As String
	Public TransactTime As String
	''' <summary>
	''' Tag 77 always parses into this field, including for Fidessa, whose layout writes
	''' PositionEffect rather than OpenClose under tag 77.
	''' </summary>
	Public OpenClose As String
	Public StopPx As String
	Public SecurityDesc As String
	Public ClientID As String
	Public MinQty As String
	Public SecurityType As String
	Public CustomerOrFirm As String
	Public MaxShow As String
	Public ExpireDate As String
	Public OmnibusAccount As String
	''' <summary>
	''' Filled from tag 9208, from tag 5002, and from tag 9702 when MessageVersion is not 2; the
	''' last of these to arrive wins. ICE writes it as 9208, while CME, CFEBats and MIAX write it as
	''' 9702.
	''' </summary>
	Public CtiCode As String
	Public FeeBilling As String
	Public GiveUpFirm As String
	Public CmtaGiveupCD As String
	Public PostExecutionAllocation As String
	Public CorrelationClOrdID As String
	Public OriginatorUserId As String
	Public ClearingAccount As String
	Public ClearingFirm As String
	Public AccountCode As String
	Public CustomerAccountRefId As String
	Public ExecBroker As String
	Public MaxFloor As String
	Public ExDestination As String
	Public SecurityIDSource As String
	Public MaturityMonthYear As String
	Public MaturityDay As String
	''' <summary>
	''' Fidessa writes this as tag 541, but ParseTag sends incoming 541 to the active InstrumentLegs
	''' entry, so parsing never sets this order-level value.
	''' </summary>
	Public MaturityDate As String
	Public PutOrCall As String
	Public StrikePrice As String
	''' <summary>
	''' Tag 47 sets both Rule80A and OrderCapacity. CBOE writes tag 47 from Rule80A and CFEBats
	''' writes it from OrderCapacity, so each layout reads its own value back from the same tag.
	''' </summary>
	Public Rule80A As String
	''' <summary>
	''' Besides tag 47, this is filled from tag 528, but only when MessageVersion is 31; Fidessa
	''' writes it as 528.
	''' </summary>
	Public OrderCapacity As String
	Public CoveredOrUncovered As String
	Public DiscretionInst As String
	Public DiscretionOffset As String
	Public DiscretionMoveType As String
	Public DirectedFirm As String
	Public BrokerRoutingID As String
	Public ClearingOptionalData As String
	Public MultiLegPositionEffects As String
	Public MultilegCoveredOrUncovered As String
	Public MultilegStockClearingFirm As String
	''' <summary>
	''' Tags 9321 and 526 both land here, so if both arrive the later one wins. CBOE writes 9321 and
	''' LiffeUTP writes 526.
	''' </summary>
	Public SecondaryClOrdID As String
	Public AuctionContingency As String
	Public AuctionID As String
	''' <summary>
	''' Tags 9465, 1724 and 5213 all land here, the last one parsed winning. CBOE, EuronextOptiq and
	''' LiffeUTP each write it under one of those three tags, in that order.
	''' </summary>
	Public OrderOrigin As String
	Public ExtendedPriceType As String
	Public PriceType As String
	Public TradeInputSource As String
	Public TradeInputDevice As String
	Public CustOrderCapacity As String
	Public ClientInfo As String
	''' <summary>
	''' Read from tag 7443 only when MessageVersion is not 38; for version 38 the tag belongs to the
	''' active Sides entry.
	''' </summary>
	Public PostingAction As String
	Public PostOrderIndicator As String
	Public ManualOrderIndicator As String
	Public AccountType As String
	Public ExpireTime As String
	Public MemoField As String
	Public Memo As String
	Public CustOrderHandlingInst As String
	Public SecurityExchange As String
	Public MarketSegmentID As String
	Public SimpleSecurityID As String
	Public PartyIDTakeUpTradingFirm As String
	Public PartyIDOrderOriginationFirm As String
	Public PartyIDBeneficiary As String
	Public ApplSeqIndicator As String
	Public PriceValidityCheckType As String
	Public TradingSessionSubID As String
	Public TradingCapacity As String
	Public RegulatoryText As String
	Public FreeText1 As String
	Public FreeText2 As String
	Public FreeText3 As String
	Public TrailingDelta As String
	''' <summary>
	''' Filled from tag 10101 and from tag 5167. T4 writes 10101 and CBOE writes 5167.
	''' </summary>
	Public TriggerPrice As String
	Public TriggerStop As String
	Public TriggerStopTrail As String
	Public ActivationType As String
	Public ActivationValue As String
	''' <summary>
	''' Filled from tags 7928 and 9821. ICE writes 9821; CME, CFEBats and MIAX write 7928;
	''' EuronextOptiq writes 2362.
	''' </summary>
	Public SelfMatchPreventionID As String
	''' <summary>
	''' Filled from tags 8000 and 9822. CME writes 8000 and ICE writes 9822.
	''' </summary>
	Public SelfMatchPreventionInstruction As String
	Public OrdEntryType As String
	Public UserHandlingInstruction As String
	Public PreTradeAnonymity As String
	Public RiskReset As String
	Public CustomGroupID As String
	''' <summary>
	''' Entries are filled from tags 448, 447, 452 and 2376. The LME, NADEX, LiffeUTP, Fidessa and
	''' EuronextOptiq layouts each write their own subset and order of these fields per entry.
	''' </summary>
	Public Parties As GroupList(Of FIXParty)
	''' <summary>
	''' Kept apart from Parties because it uses its own tag set (524, 525, 538, 2384) and its own
	''' 539 count. Only EuronextOptiq writes it.
	''' </summary>
	Public NestedParties As GroupList(Of FIXParty)
	''' <summary>
	''' Entries are filled from tags 79, 209, 9196 and 80, trimmed. ICE writes all four per entry
	''' and CME writes only the account.
	''' </summary>
	Public Allocs As GroupList(Of FIXAlloc)
	''' <summary>
	''' Plain strings rather than group entries; each incoming tag 336 appends one. LiffeUTP and
	''' EuronextOptiq send only the first, while CBOE and Fidessa send them all under a 386 count.
	''' </summary>
	Public TradingSessions As List(Of String)
	''' <summary>
	''' Each incoming tag 577 appends here unless MessageVersion is 38; only LiffeUTP writes them,
	''' under a 576 count.
	''' </summary>
	Public ClearingInstructions As List(Of String)
	''' <summary>
	''' Type and value pairs from tags 2594 and 2595, written by Fidessa and EuronextOptiq under a
	''' 2593 count.
	''' </summary>
	Public OrderAttributes As GroupList(Of FIXOrderAttribute)
	''' <summary>
	''' Side entries used by the EuronextOptiq layout. Tags 9941, 21804 and 20021 always go here.
	''' Tags 1, 54, 58, 528, 577, 6399 and 7443 go here only when MessageVersion is 38.
	''' </summary>
	Public Sides As GroupList(Of FIXSide)
	Public FrequentTraderID As String
	Public StpIdentifier As String
	Public StpFlagsValue As String
	''' <summary>
	''' Filled from tags 5004 and 25004. CFEBats writes 25004, and the XML uses the attribute name
	''' OperatorID for it.
	''' </summary>
	Public OEOID As String
	Public CorrespondentFirmNumber As String
	Public CmtaFirmNumber As String
	Public SubAccount As String
	Public DirectElectronicAccess As String
	Public LiquidityProvision As String
	Public ClientBranchCountry As String
	Public CommodityDerivIndicator As String
	''' <summary>
	''' Filled from tags 9704, 10048 and 20053, so the last of them parsed wins.
	''' </summary>
	Public InvestmentDecision As String
	''' <summary>
	''' Filled from tags 9705, 10049 and 20128, so the last of them parsed wins.
	''' </summary>
	Public ExecutionDecision As String
	Public ClientIDCode As String
	Public MiFIDID As String
	Public OrderRestrictions As String
	Public RFQPrice As String
	Public RFQQuantity As String
	Public NonExecutingBroker As String
	Public ExecutionDecisionAlgo As String
	Public InvestmentDecisionAlgo As String
	Public DeferralIndicator As String
	Public SettlmntTyp As String
	Public FutSettDate As String
	Public SymbolSfx As String
	Public CountryOfIssue As String
	Public Issuer As String
	Public LocateReqd As String
	Public CashOrderQty As String
	Public Currency As String
	Public ComplianceID As String
	Public IOIid As String
	Public QuoteID As String
	Public EffectiveTime As String
	Public Commission As String
	Public CommType As String
	Public ForexReq As String
	Public SettlCurrency As String
	Public PegDifference As String
	Public AccruedInterestAmt As String
	Public CustDirectedOrder As String
	Public SORIndicator As String
	Public SettlMethod As String
	Public ListID As String
	Public AbbreviatedPrice As String
	Public AvgPXIndicator As String
	Public AvgPxGroupID As String
	Public ClearingTradePriceType As String
	Public LastCapacity As String
	Public NonExecCIID As String
	Public EMM As String
	Public STPAggressorIndicator As String
	Public DisclosedQtyRandIndicator As String
	Public CancelOnDisconnectIndicator As String
	Public PegPriceType As String
	''' <summary>
	''' EuronextOptiq writes this as tag 211, but ParseTag stores incoming 211 in PegDifference, so
	''' parsing never fills this field.
	''' </summary>
	Public PegOffsetValuee As String
	Public DarkExecutionInstruction As String
	Public UndisclosedPrice As String
	Public DisplayQty As String
	Public UndisclosedIcebergType As String
	Public TriggeredStopTimeInForce As String
	Public QuoteReqID As String
	Public RFQAnswerIndicator As String
	Public RFQConfirmationIndicator As String
	Public ConditionalOrderFlag As String
	Public FRMARAMPLP As String
	Public TradingCollarDollarValue As String


	''' <summary>
	''' Builds an empty outgoing order; type and category are fixed for every instance of this
	''' class.
	''' </summary>
	Sub New()
		MyBase.New(MessageType.FIXNewOrder, MessageCategory.Order)
	End Sub

	''' <summary>
	''' Hands the version and received bytes to the base constructor, together with the same fixed
	''' type and category as the parameterless constructor.
	''' </summary>
	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.FIXNewOrder, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Resets the base state first, then sets each string field to $"" (an interpolated string with
	''' no holes, which is simply the empty string) and each collection to a new empty list. This
	''' gives BuildMessageBytes and BuildMessageXML values and counts to read without null checks,
	''' and gives ParseTag lists to append to.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
		' The groups have to exist before any tag is parsed, because ParseTag calls GetActive on
		' them as soon as a group tag arrives.
		Allocs = New GroupList(Of FIXAlloc)()
		Parties = New GroupList(Of FIXParty)()
		NestedParties = New GroupList(Of FIXParty)()
		Account = $""
		ClOrdID = $""
		HandlInst = $""
		ExecInst = $""
		OrderQty = $""
		OrdType = $""
		Price = $""
		SecurityID = $""
		Side = $""
		PositionEffect = $""
		Symbol = $""
		CFICode = $""
		' Reset to an empty list, so the LME layout writes a leg count of zero until legs are
		' added.
		InstrumentLegs = New GroupList(Of FIXInstrumentLeg)()
		Text = $""
		TimeInForce = $""
		TransactTime = $""
		OpenClose = $""
		StopPx = $""
		SecurityDesc = $""
		ClientID = $""
		MinQty = $""
		SecurityType = $""
		CustomerOrFirm = $""
		MaxShow = $""
		ExpireDate = $""
		OmnibusAccount = $""
		CtiCode = $""
		FeeBilling = $""
		GiveUpFirm = $""
		CmtaGiveupCD = $""
		PostExecutionAllocation = $""
		CorrelationClOrdID = $""
		OriginatorUserId = $""
		ClearingAccount = $""
		ClearingFirm = $""
		AccountCode = $""
		CustomerAccountRefId = $""
		ExecBroker = $""
		MaxFloor = $""
		ExDestination = $""
		SecurityIDSource = $""
		MaturityMonthYear = $""
		MaturityDay = $""
		MaturityDate = $""
		PutOrCall = $""
		StrikePrice = $""
		Rule80A = $""
		OrderCapacity = $""
		CoveredOrUncovered = $""
		DiscretionInst = $""
		DiscretionOffset = $""
		DiscretionMoveType = $""
		DirectedFirm = $""
		BrokerRoutingID = $""
		ClearingOptionalData = $""
		MultiLegPositionEffects = $""
		MultilegCoveredOrUncovered = $""
		MultilegStockClearingFirm = $""
		SecondaryClOrdID = $""
		AuctionContingency = $""
		AuctionID = $""
		OrderOrigin = $""
		ExtendedPriceType = $""
		PriceType = $""
		TradeInputSource = $""
		TradeInputDevice = $""
		CustOrderCapacity = $""
		ClientInfo = $""
		PostingAction = $""
		PostOrderIndicator = $""
		ManualOrderIndicator = $""
		AccountType = $""
		ExpireTime = $""
		MemoField = $""
		Memo = $""
		CustOrderHandlingInst = $""
		SecurityExchange = $""
		MarketSegmentID = $""
		SimpleSecurityID = $""
		PartyIDTakeUpTradingFirm = $""
		PartyIDOrderOriginationFirm = $""
		PartyIDBeneficiary = $""
		ApplSeqIndicator = $""
		PriceValidityCheckType = $""
		TradingSessionSubID = $""
		TradingCapacity = $""
		RegulatoryText = $""
		FreeText1 = $""
		FreeText2 = $""
		FreeText3 = $""
		TrailingDelta = $""
		TriggerPrice = $""
		TriggerStop = $""
		TriggerStopTrail = $""
		ActivationType = $""
		ActivationValue = $""
		SelfMatchPreventionID = $""
		SelfMatchPreventionInstruction = $""
		OrdEntryType = $""
		UserHandlingInstruction = $""
		PreTradeAnonymity = $""
		' These two are plain string lists that ParseTag appends to with Add, not GroupList
		' collections reached through GetActive.
		TradingSessions = New List(Of String)()
		ClearingInstructions = New List(Of String)()
		OrderAttributes = New GroupList(Of FIXOrderAttribute)()
		Sides = New GroupList(Of FIXSide)()
		FrequentTraderID = $""
		StpIdentifier = $""
		StpFlagsValue = $""
		OEOID = $""
		CorrespondentFirmNumber = $""
		CmtaFirmNumber = $""
		SubAccount = $""
		DirectElectronicAccess = $""
		LiquidityProvision = $""
		ClientBranchCountry = $""
		CommodityDerivIndicator = $""
		InvestmentDecision = $""
		ExecutionDecision = $""
		ClientIDCode = $""
		MiFIDID = $""
		OrderRestrictions = $""
		RFQPrice = $""
		RFQQuantity = $""
		NonExecutingBroker = $""
		ExecutionDecisionAlgo = $""
		InvestmentDecisionAlgo = $""
		DeferralIndicator = $""
		RiskReset = $""
		CustomGroupID = $""
		SettlmntTyp = $""
		FutSettDate = $""
		SymbolSfx = $""
		CountryOfIssue = $""
		Issuer = $""
		LocateReqd = $""
		CashOrderQty = $""
		Currency = $""
		ComplianceID = $""
		IOIid = $""
		QuoteID = $""
		EffectiveTime = $""
		Commission = $""
		CommType = $""
		ForexReq = $""
		SettlCurrency = $""
		PegDifference = $""
		AccruedInterestAmt = $""
		CustDirectedOrder = $""
		SORIndicator = $""
		SettlMethod = $""
		ListID = $""
		AbbreviatedPrice = $""
		AvgPXIndicator = $""
		AvgPxGroupID = $""
		ClearingTradePriceType = $""
		LastCapacity = $""
		NonExecCIID = $""
		EMM = $""
		STPAggressorIndicator = $""
		DisclosedQtyRandIndicator = $""
		CancelOnDisconnectIndicator = $""
		PegPriceType = $""
		PegOffsetValuee = $""
		DarkExecutionInstruction = $""
		UndisclosedPrice = $""
		DisplayQty = $""
		UndisclosedIcebergType = $""
		TriggeredStopTimeInForce = $""
		QuoteReqID = $""
		RFQAnswerIndicator = $""
		RFQConfirmationIndicator = $""
		ConditionalOrderFlag = $""
		FRMARAMPLP = $""
		TradingCollarDollarValue = $""
	End Sub

	''' <summary>
	''' Produces the wire body as text. It starts with the base header text, appends the tags of the
	''' layout chosen by MessageVersion through AddTag, and returns the text encoded as ASCII.
	''' Within each case, the line order is the tag order on the wire, so reordering lines changes
	''' the message. A MessageVersion matching none of the cases yields only the base text.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sb As New StringBuilder()
		sb.Append(BaseBuildMessage())

		Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            'ICE
			Case FIXUtil.FixMessageVersion.ICE
				' In the ICE layout, ClOrdID, ClientID and OriginatorUserId lead the message,
				' followed by the instrument, the side and the quantity.
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "109", ClientID)
				AddTag(sb, "9139", OriginatorUserId)
				AddTag(sb, "21", HandlInst)
				AddTag(sb, "18", ExecInst, True)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "167", SecurityType, True)
				AddTag(sb, "201", PutOrCall, True)
				AddTag(sb, "202", StrikePrice, True)
				AddTag(sb, "1031", CustOrderHandlingInst, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "210", MaxShow, True)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "423", PriceType, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "77", OpenClose, True)
				AddTag(sb, "59", TimeInForce, True)
				AddTag(sb, "432", ExpireDate, True)
				' The 78 count is written only when at least one allocation exists, and it
				' precedes the entries. Each entry opens with 209, so with two allocations the
				' text gets a count of 2 followed by 209, 9196, 79 and 80 twice.
				If Allocs.Count > 0 Then
					AddTag(sb, "78", Allocs.Count)
					For Each a As FIXAlloc In Allocs
						AddTag(sb, "209", a.AllocHandlInst)
						AddTag(sb, "9196", a.GiveUpClearingFirm)
						AddTag(sb, "79", a.AllocAccount)
						AddTag(sb, "80", a.AllocQty)
					Next
				End If
				' ICE's 9700 to 9707 tags carry the regulatory fields, which matches how ParseTag
				' reads 9701, 9702, 9706 and 9707 when MessageVersion is 2.
				AddTag(sb, "440", ClearingAccount, True)
				AddTag(sb, "439", ClearingFirm, True)
				AddTag(sb, "9121", MemoField, True)
				AddTag(sb, "9195", AccountCode, True)
				AddTag(sb, "9208", CtiCode, True)
				AddTag(sb, "9207", CustomerAccountRefId, True)
				AddTag(sb, "9700", DirectElectronicAccess, True)
				AddTag(sb, "9701", TradingCapacity, True)
				AddTag(sb, "9702", LiquidityProvision, True)
				AddTag(sb, "9703", CommodityDerivIndicator, True)
				AddTag(sb, "9704", InvestmentDecision, True)
				AddTag(sb, "9705", ExecutionDecision, True)
				AddTag(sb, "9706", ClientIDCode, True)
				AddTag(sb, "9707", MiFIDID, True)
				AddTag(sb, "1028", ManualOrderIndicator, True)
				AddTag(sb, "9821", SelfMatchPreventionID, True)
				AddTag(sb, "9822", SelfMatchPreventionInstruction, True)

            'CME
			Case FIXUtil.FixMessageVersion.CME
				' The CME layout leads with Account, and here 9702 carries CtiCode and 9707
				' GiveUpFirm, the meanings ParseTag gives those tags when MessageVersion is not 2.
				AddTag(sb, "1", Account)
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "21", HandlInst)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "48", SecurityID, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "58", Text, True)
				AddTag(sb, "59", TimeInForce, True)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "77", OpenClose, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "107", SecurityDesc)
				AddTag(sb, "110", MinQty, True)
				AddTag(sb, "167", SecurityType)
				AddTag(sb, "204", CustomerOrFirm)
				AddTag(sb, "210", MaxShow, True)
				AddTag(sb, "432", ExpireDate, True)
				AddTag(sb, "9702", CtiCode)
				AddTag(sb, "9707", GiveUpFirm, True)
				AddTag(sb, "9708", CmtaGiveupCD, True)
				AddTag(sb, "9710", PostExecutionAllocation, True)
				AddTag(sb, "9717", CorrelationClOrdID)
				AddTag(sb, "1028", ManualOrderIndicator)
				' CME uses the same 78 count as ICE but sends only the account of each allocation,
				' so the 209, 9196 and 80 values are dropped here.
				If Allocs.Count > 0 Then
					AddTag(sb, "78", Allocs.Count)
					For Each a As FIXAlloc In Allocs
						AddTag(sb, "79", a.AllocAccount)
					Next
				End If
				AddTag(sb, "1031", CustOrderHandlingInst, True)
				AddTag(sb, "7928", SelfMatchPreventionID, True)
				AddTag(sb, "8000", SelfMatchPreventionInstruction, True)
				AddTag(sb, "1091", PreTradeAnonymity, True)
				AddTag(sb, "5149", Memo, True)
				AddTag(sb, "819", AvgPXIndicator, True)
				AddTag(sb, "1731", AvgPxGroupID, True)
				AddTag(sb, "1598", ClearingTradePriceType, True)

            'LME
			Case FIXUtil.FixMessageVersion.LME
				' The LME layout has no Account tag; parties and instrument legs identify the
				' order instead.
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "21", HandlInst)
				' The party group is written only when it has entries; each entry is 448, then
				' 452, then 447.
				If Parties.Count > 0 Then
					AddTag(sb, "453", Parties.Count)
					For Each p In Parties
						AddTag(sb, "448", p.PartyID)
						AddTag(sb, "452", p.PartyRole)
						AddTag(sb, "447", p.PartyIDSource, True)
					Next
				End If
				AddTag(sb, "18", ExecInst, True)
				AddTag(sb, "111", MaxFloor, True)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "461", CFICode)
				' Unlike the party group, the 10010 leg count is written even when InstrumentLegs
				' is empty, so an order without legs still carries a count of zero. Each leg then
				' opens with 10004.
				AddTag(sb, "10010", InstrumentLegs.Count)
				For Each l As FIXInstrumentLeg In InstrumentLegs
					AddTag(sb, "10004", l.PromptType)
					AddTag(sb, "10000", l.MaturityRollingPrompt, True)
					AddTag(sb, "541", l.MaturityDate, True)
					AddTag(sb, "10001", l.MaturityAveragePrompt, True)
				Next
				AddTag(sb, "202", StrikePrice, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "60", TransactTime, True)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "529", OrderRestrictions, True)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "44", Price)
				AddTag(sb, "5474", AbbreviatedPrice, True)
				AddTag(sb, "59", TimeInForce, True)
				AddTag(sb, "126", ExpireTime, True)
				AddTag(sb, "432", ExpireDate, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "58", Text, True)
				AddTag(sb, "389", DiscretionOffset, True)
				AddTag(sb, "841", DiscretionMoveType, True)
				' LME uses its own 10048 to 10052 and 20023 tags for the regulatory values that
				' ICE sends as 9700 to 9707.
				AddTag(sb, "10048", InvestmentDecision, True)
				AddTag(sb, "10049", ExecutionDecision, True)
				AddTag(sb, "10050", DirectElectronicAccess, True)
				AddTag(sb, "10051", TradingCapacity, True)
				AddTag(sb, "10052", ClientBranchCountry, True)
				AddTag(sb, "20023", CommodityDerivIndicator, True)
				AddTag(sb, "581", AccountType, True)

            'Nadex
			Case FIXUtil.FixMessageVersion.NADEX
				' The NADEX layout writes a party group without the 447 source field: only 448 and
				' 452 per entry.
				AddTag(sb, "11", ClOrdID)
				If Parties.Count > 0 Then
					AddTag(sb, "453", Parties.Count)
					For Each p In Parties
						AddTag(sb, "448", p.PartyID)
						AddTag(sb, "452", p.PartyRole)
					Next
				End If
				AddTag(sb, "581", AccountType, True)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "54", Side)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "44", Price)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "59", TimeInForce)
				AddTag(sb, "126", ExpireTime, True)
				AddTag(sb, "582", CustOrderCapacity, True)
				AddTag(sb, "5003", PostOrderIndicator, True)

            'CBOE
			Case FIXUtil.FixMessageVersion.CBOE
				' The CBOE layout carries the most option and routing fields, including maturity,
				' put or call, strike and the covered and customer flags.
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "109", ClientID, True)
				AddTag(sb, "76", ExecBroker)
				AddTag(sb, "1", Account, True)
				AddTag(sb, "21", HandlInst)
				AddTag(sb, "18", ExecInst, True)
				AddTag(sb, "110", MinQty, True)
				AddTag(sb, "111", MaxFloor, True)
				AddTag(sb, "100", ExDestination, True)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "48", SecurityID, True)
				AddTag(sb, "22", SecurityIDSource, True)
				AddTag(sb, "167", SecurityType)
				AddTag(sb, "200", MaturityMonthYear, True)
				AddTag(sb, "205", MaturityDay, True)
				AddTag(sb, "201", PutOrCall, True)
				AddTag(sb, "202", StrikePrice, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "59", TimeInForce, True)
				AddTag(sb, "47", Rule80A, True)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "77", OpenClose, True)
				AddTag(sb, "203", CoveredOrUncovered, True)
				AddTag(sb, "204", CustomerOrFirm, True)
				' The 386 count is written unconditionally, so an empty TradingSessions list still
				' sends a count of zero followed by no 336 tags.
				AddTag(sb, "386", TradingSessions.Count)
				For Each ts As String In TradingSessions
					AddTag(sb, "336", ts)
				Next
				AddTag(sb, "388", DiscretionInst, True)
				AddTag(sb, "389", DiscretionOffset, True)
				AddTag(sb, "439", ClearingFirm, True)
				AddTag(sb, "440", ClearingAccount, True)
				AddTag(sb, "5167", TriggerPrice, True)
				AddTag(sb, "5941", DirectedFirm, True)
				AddTag(sb, "6818", BrokerRoutingID, True)
				AddTag(sb, "9324", ClearingOptionalData, True)
				AddTag(sb, "9370", MultiLegPositionEffects, True)
				AddTag(sb, "9371", MultilegCoveredOrUncovered, True)
				AddTag(sb, "9372", MultilegStockClearingFirm, True)
				AddTag(sb, "9321", SecondaryClOrdID, True)
				AddTag(sb, "9384", AuctionContingency, True)
				AddTag(sb, "9385", AuctionID, True)
				AddTag(sb, "9465", OrderOrigin, True)
				AddTag(sb, "9469", ExtendedPriceType, True)
				AddTag(sb, "21080", OrdEntryType, True)
				AddTag(sb, "21081", UserHandlingInstruction, True)
				AddTag(sb, "21097", FrequentTraderID, True)

            'CfeBats
			Case FIXUtil.FixMessageVersion.CFEBats
				' CFEBats is the only layout that writes PossResend, as tag 97, and it puts it
				' ahead of the order fields.
				AddTag(sb, "97", PossResend, True)
				AddTag(sb, "1", Account)
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "167", SecurityType)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "200", MaturityMonthYear, True)
				AddTag(sb, "205", MaturityDay, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "99", StopPx, True)
				' OrderCapacity goes out as tag 47 here, the same tag CBOE fills from Rule80A;
				' ParseTag sets both fields from tag 47.
				AddTag(sb, "47", OrderCapacity)
				AddTag(sb, "59", TimeInForce, True)
				AddTag(sb, "110", MinQty, True)
				AddTag(sb, "77", OpenClose, True)
				AddTag(sb, "7692", RiskReset, True)
				AddTag(sb, "7928", SelfMatchPreventionID, True)
				AddTag(sb, "439", ClearingFirm, True)
				AddTag(sb, "440", ClearingAccount, True)
				AddTag(sb, "7699", CustomGroupID, True)
				AddTag(sb, "9702", CtiCode)
				AddTag(sb, "1028", ManualOrderIndicator)
				AddTag(sb, "1031", CustOrderHandlingInst)
				AddTag(sb, "25004", OEOID)
				AddTag(sb, "21097", FrequentTraderID)

            ' LiffeUTP
			Case FIXUtil.FixMessageVersion.LiffeUTP
				' LiffeUTP identifies the instrument by SecurityIDSource and SecurityID rather
				' than by Symbol.
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "423", PriceType)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "432", ExpireDate, True)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "110", MinQty, True)
				' Only the first trading session is sent, as a bare 336 with no 386 count; any
				' further entries in TradingSessions are not written by this layout.
				If TradingSessions.Count > 0 Then AddTag(sb, "336", TradingSessions(0))
				AddTag(sb, "526", SecondaryClOrdID, True)
				AddTag(sb, "22", SecurityIDSource)
				AddTag(sb, "48", SecurityID)
				AddTag(sb, "1", Account, True)
				AddTag(sb, "578", TradeInputSource, True)
				AddTag(sb, "579", TradeInputDevice, True)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "54", Side)
				AddTag(sb, "59", TimeInForce)
				AddTag(sb, "5213", OrderOrigin, True)
				' The 576 count and its 577 entries are written only when ClearingInstructions is
				' not empty.
				If ClearingInstructions.Count > 0 Then
					AddTag(sb, "576", ClearingInstructions.Count)
					For Each ci As String In ClearingInstructions
						AddTag(sb, "577", ci)
					Next
				End If
				AddTag(sb, "6399", AccountCode, True)
				AddTag(sb, "582", CustOrderCapacity, True)
				AddTag(sb, "5789", ClientInfo, True)
				' LiffeUTP orders party fields as 448, 447, 452, which differs from LME's 448,
				' 452, 447.
				If Parties.Count > 0 Then
					AddTag(sb, "453", Parties.Count)
					For Each p In Parties
						AddTag(sb, "448", p.PartyID)
						AddTag(sb, "447", p.PartyIDSource)
						AddTag(sb, "452", p.PartyRole)
					Next
				End If
				AddTag(sb, "7443", PostingAction, True)
				' LiffeUTP's 20051 to 20128, 21017 and 21051 tags feed the same regulatory fields
				' that ParseTag also fills from the ICE and LME tag numbers.
				AddTag(sb, "20051", ClientIDCode, True)
				AddTag(sb, "20128", ExecutionDecision, True)
				AddTag(sb, "20053", InvestmentDecision, True)
				AddTag(sb, "20054", NonExecutingBroker, True)
				AddTag(sb, "21017", DirectElectronicAccess, True)
				AddTag(sb, "20074", ExecutionDecisionAlgo, True)
				AddTag(sb, "20077", InvestmentDecisionAlgo, True)
				AddTag(sb, "20075", DeferralIndicator, True)
				AddTag(sb, "20126", CommodityDerivIndicator, True)
				AddTag(sb, "21051", TradingCapacity, True)

            ' Fidessa
			Case FIXUtil.FixMessageVersion.Fidessa
				' Fidessa marks most of its fields with a third AddTag argument of True; only
				' ClOrdID, TradingSessions' count, Side, TransactTime, OrdType and the group
				' members are written without it.
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "1", Account, True)
				AddTag(sb, "63", SettlmntTyp, True)
				AddTag(sb, "64", FutSettDate, True)
				AddTag(sb, "21", HandlInst, True)
				AddTag(sb, "18", ExecInst, True)
				AddTag(sb, "110", MinQty, True)
				AddTag(sb, "111", MaxFloor, True)
				AddTag(sb, "100", ExDestination, True)
				' Fidessa writes the session count only when there is at least one session,
				' whereas CBOE writes it even for zero.
				If TradingSessions.Count > 0 Then
					AddTag(sb, "386", TradingSessions.Count)
					For Each ts As String In TradingSessions
						AddTag(sb, "336", ts)
					Next
				End If
				AddTag(sb, "55", Symbol, True)
				AddTag(sb, "65", SymbolSfx, True)
				AddTag(sb, "48", SecurityID, True)
				AddTag(sb, "22", SecurityIDSource, True)
				AddTag(sb, "461", CFICode, True)
				AddTag(sb, "200", MaturityMonthYear, True)
				AddTag(sb, "541", MaturityDate, True)
				AddTag(sb, "470", CountryOfIssue, True)
				AddTag(sb, "202", StrikePrice, True)
				AddTag(sb, "207", SecurityExchange, True)
				AddTag(sb, "106", Issuer, True)
				AddTag(sb, "107", SecurityDesc, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "114", LocateReqd, True)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "38", OrderQty, True)
				AddTag(sb, "152", CashOrderQty, True)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "423", PriceType, True)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "15", Currency, True)
				AddTag(sb, "376", ComplianceID, True)
				AddTag(sb, "23", IOIid, True)
				AddTag(sb, "117", QuoteID, True)
				AddTag(sb, "59", TimeInForce, True)
				AddTag(sb, "168", EffectiveTime, True)
				AddTag(sb, "432", ExpireDate, True)
				AddTag(sb, "126", ExpireTime, True)
				AddTag(sb, "12", Commission, True)
				AddTag(sb, "13", CommType, True)
				AddTag(sb, "528", OrderCapacity, True)
				AddTag(sb, "121", ForexReq, True)
				AddTag(sb, "120", SettlCurrency, True)
				AddTag(sb, "58", Text, True)
				' Fidessa sends PositionEffect under tag 77, while ParseTag stores any incoming 77
				' in OpenClose.
				AddTag(sb, "77", PositionEffect, True)
				AddTag(sb, "203", CoveredOrUncovered, True)
				AddTag(sb, "204", CustomerOrFirm, True)
				AddTag(sb, "211", PegDifference, True)
				AddTag(sb, "388", DiscretionInst, True)
				AddTag(sb, "389", DiscretionOffset, True)
				AddTag(sb, "159", AccruedInterestAmt, True)
				AddTag(sb, "1029", CustDirectedOrder, True)
				If Parties.Count > 0 Then
					AddTag(sb, "453", Parties.Count)
					For Each p In Parties
						AddTag(sb, "448", p.PartyID)
						AddTag(sb, "447", p.PartyIDSource)
						AddTag(sb, "452", p.PartyRole)
					Next
				End If
				' Order attributes are written as a 2593 count followed by type and value pairs,
				' and only when the list has entries.
				If OrderAttributes.Count > 0 Then
					AddTag(sb, "2593", OrderAttributes.Count)
					For Each o As FIXOrderAttribute In OrderAttributes
						AddTag(sb, "2594", o.OrderAttributeType)
						AddTag(sb, "2595", o.OrderAttributeValue)
					Next
				End If
				AddTag(sb, "7116", SORIndicator, True)
				AddTag(sb, "1193", SettlMethod, True)
				AddTag(sb, "1028", ManualOrderIndicator, True)
				AddTag(sb, "66", ListID, True)

            'Euronext
			Case FIXUtil.FixMessageVersion.EuronextOptiq
				' EuronextOptiq leads with TransactTime before ClOrdID and identifies the
				' instrument by SecurityID, SecurityIDSource and EMM.
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "48", SecurityID)
				AddTag(sb, "22", SecurityIDSource)
				AddTag(sb, "20020", EMM)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "59", TimeInForce)
				' As in LiffeUTP, only the first session is sent and there is no count tag.
				If TradingSessions.Count > 0 Then AddTag(sb, "336", TradingSessions(0), True)
				AddTag(sb, "29", LastCapacity)
				AddTag(sb, "21081", NonExecCIID, True)
				' The 453 count is written even when Parties is empty, and each entry carries four
				' fields, ending with the 2376 qualifier.
				AddTag(sb, "453", Parties.Count)
				For Each p In Parties
					AddTag(sb, "448", p.PartyID)
					AddTag(sb, "447", p.PartyIDSource)
					AddTag(sb, "452", p.PartyRole)
					AddTag(sb, "2376", p.PartyRoleQualifier)
				Next
				AddTag(sb, "21015", STPAggressorIndicator, True)
				AddTag(sb, "21016", DisclosedQtyRandIndicator, True)
				AddTag(sb, "21018", CancelOnDisconnectIndicator)
				AddTag(sb, "1094", PegPriceType, True)
				AddTag(sb, "211", PegOffsetValuee, True)
				AddTag(sb, "20052", DarkExecutionInstruction, True)
				AddTag(sb, "1724", OrderOrigin, True)
				If OrderAttributes.Count > 0 Then
					AddTag(sb, "2593", OrderAttributes.Count)
					For Each o As FIXOrderAttribute In OrderAttributes
						AddTag(sb, "2594", o.OrderAttributeType)
						AddTag(sb, "2595", o.OrderAttributeValue)
					Next
				End If
				AddTag(sb, "2362", SelfMatchPreventionID, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "20004", UndisclosedPrice, True)
				AddTag(sb, "1138", DisplayQty, True)
				AddTag(sb, "110", MinQty, True)
				AddTag(sb, "126", ExpireTime, True)
				AddTag(sb, "432", ExpireDate, True)
				AddTag(sb, "20005", UndisclosedIcebergType, True)
				AddTag(sb, "20175", TriggeredStopTimeInForce, True)
				AddTag(sb, "131", QuoteReqID, True)
				AddTag(sb, "21037", RFQAnswerIndicator, True)
				AddTag(sb, "21038", RFQConfirmationIndicator, True)
				AddTag(sb, "21800", ConditionalOrderFlag, True)
				AddTag(sb, "21801", FRMARAMPLP, True)
				AddTag(sb, "23", IOIid, True)
				' Each side entry opens with 54. Its nested tags 1, 58, 577, 6399, 7443 and 528
				' are those that ParseTag routes to Sides when MessageVersion is 38.
				If Sides.Count > 0 Then
					AddTag(sb, "552", Sides.Count)
					For Each s As FIXSide In Sides
						AddTag(sb, "54", s.Side)
						AddTag(sb, "577", s.ClearingInstruction, True)
						AddTag(sb, "58", s.Text, True)
						AddTag(sb, "1", s.Account, True)
						AddTag(sb, "6399", s.AccountCode)
						AddTag(sb, "20021", s.LPRole, True)
						AddTag(sb, "9941", s.TechnicalOrdType, True)
						AddTag(sb, "7443", s.PostingAction, True)
						AddTag(sb, "21804", s.LongClientID, True)
						AddTag(sb, "528", s.OrderCapacity, True)
					Next
				End If
				' Nested parties use the 539 count and the 524, 525, 538 and 2384 tags, separate
				' from the 453 party group above, and they are written only when present.
				If NestedParties.Count > 0 Then
					AddTag(sb, "539", NestedParties.Count)
					For Each p As FIXParty In NestedParties
						AddTag(sb, "524", p.PartyID)
						AddTag(sb, "525", p.PartyIDSource)
						AddTag(sb, "538", p.PartyRole)
						AddTag(sb, "2384", p.PartyRoleQualifier)
					Next
				End If
			'T4
			Case FIXUtil.FixMessageVersion.T4
				' The T4 layout adds the 10100 to 10105 trailing and trigger tags, which ParseTag
				' reads back into the same six fields.
				AddTag(sb, "1", Account)
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "48", SecurityID)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "207", SecurityExchange)
				AddTag(sb, "107", SecurityDesc, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "110", MinQty, True)
				AddTag(sb, "210", MaxShow, True)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "201", PutOrCall, True)
				AddTag(sb, "202", StrikePrice, True)
				AddTag(sb, "200", MaturityMonthYear, True)
				AddTag(sb, "59", TimeInForce)
				AddTag(sb, "432", ExpireDate, True)
				AddTag(sb, "167", SecurityType)
				AddTag(sb, "21", HandlInst)
				AddTag(sb, "58", Text, True)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "77", OpenClose, True)
				AddTag(sb, "204", CustomerOrFirm, True)
				AddTag(sb, "1028", ManualOrderIndicator, True)
				AddTag(sb, "10100", TrailingDelta, True)
				AddTag(sb, "10101", TriggerPrice, True)
				AddTag(sb, "10102", ActivationType, True)
				AddTag(sb, "10103", ActivationValue, True)
				AddTag(sb, "10104", TriggerStop, True)
				AddTag(sb, "10105", TriggerStopTrail, True)
			' The MIAX layout is close to CME's field set but adds CustomGroupID,
			' SelfMatchPreventionID and TradingCollarDollarValue, and it writes CtiCode last.
			Case FIXUtil.FixMessageVersion.MIAX
				AddTag(sb, "1", Account)
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "38", OrderQty)
				AddTag(sb, "40", OrdType)
				AddTag(sb, "44", Price, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "58", Text, True)
				AddTag(sb, "59", TimeInForce)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "77", OpenClose, True)
				AddTag(sb, "99", StopPx, True)
				AddTag(sb, "110", MinQty, True)
				AddTag(sb, "204", CustomerOrFirm)
				AddTag(sb, "432", ExpireDate, True)
				AddTag(sb, "1028", ManualOrderIndicator)
				AddTag(sb, "1031", CustOrderHandlingInst)
				AddTag(sb, "1598", ClearingTradePriceType, True)
				AddTag(sb, "7699", CustomGroupID, True)
				AddTag(sb, "7928", SelfMatchPreventionID, True)
				AddTag(sb, "9478", TradingCollarDollarValue, True)
				AddTag(sb, "9702", CtiCode)
		End Select
		' Encoding.ASCII replaces any character outside 7-bit ASCII with '?', so a non-ASCII
		' character in any field reaches the wire as '?'.
		Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())
	End Function

	''' <summary>
	''' Stores one received tag and value pair and reports whether the tag was recognised. The base
	''' class is tried first, and only tags it does not claim reach the Select. Group member tags
	''' are written into the entry that GetActive returns for that tag on the matching list. A tag
	''' listed under more than one case takes the first match, and several tags feed one field, so
	''' the last such tag received decides the value.
	''' </summary>
	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		If MyBase.ParseTag(piTag, psValue) Then Return True
		Select Case piTag
			' For MessageVersion 38 an account belongs to the current side entry; every other
			' version keeps a single order-level Account.
			Case 1
				If MessageVersion = 38 Then
					Sides.GetActive(piTag).Account = psValue
				Else
					Account = psValue
				End If
			Case 11
				ClOrdID = psValue
			Case 21
				HandlInst = psValue
			Case 18
				ExecInst = psValue
			Case 29
				LastCapacity = psValue
			Case 38
				OrderQty = psValue
			Case 40
				OrdType = psValue
			Case 44
				Price = psValue
			Case 5474
				AbbreviatedPrice = psValue
			Case 48
				SecurityID = psValue
			Case 54
				If MessageVersion = 38 Then
					Sides.GetActive(piTag).Side = psValue
				Else
					Side = psValue
				End If
			Case 55
				Symbol = psValue
			Case 461
				CFICode = psValue
			' Leg tags are applied to whichever leg GetActive yields for the tag number, so the
			' order in which 10004, 10000, 541 and 10001 arrive decides which leg each value
			' joins.
			Case 10004
				InstrumentLegs.GetActive(piTag).PromptType = psValue
			Case 10000
				InstrumentLegs.GetActive(piTag).MaturityRollingPrompt = psValue
			Case 541
				InstrumentLegs.GetActive(piTag).MaturityDate = psValue
			Case 10001
				InstrumentLegs.GetActive(piTag).MaturityAveragePrompt = psValue
			Case 58
				' Text follows the same version 38 split as Account and Side: per side for 38,
				' order-level otherwise.
				If MessageVersion = 38 Then
					Sides.GetActive(piTag).Text = psValue
				Else
					Text = psValue
				End If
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
			Case 423
				PriceType = psValue
			Case 432
				ExpireDate = psValue
			Case 9208
				CtiCode = psValue
			Case 9211
				RFQQuantity = psValue
			Case 9214
				RFQPrice = psValue
			Case 9700
				DirectElectronicAccess = psValue
			' When MessageVersion is 2, tags 9701, 9702, 9706 and 9707 carry TradingCapacity,
			' LiquidityProvision, ClientIDCode and MiFIDID. For any other version, the same
			' numbers mean OmnibusAccount, CtiCode, FeeBilling and GiveUpFirm; for example, 9707
			' sets MiFIDID under version 2 but GiveUpFirm otherwise.
			Case 9701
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
			' Tag 9941, and likewise 21804 and 20021 below, goes to Sides regardless of
			' MessageVersion, so such a tag in a message of any version creates or updates a side
			' entry.
			Case 9941
				Sides.GetActive(piTag).TechnicalOrdType = psValue
			Case 7443
				If MessageVersion = 38 Then
					Sides.GetActive(piTag).PostingAction = psValue
				Else
					PostingAction = psValue
				End If
			Case 21804
				Sides.GetActive(piTag).LongClientID = psValue
			' Tag 528 is stored for versions 38 and 31 only. For any other version it still counts
			' as handled, so True is returned, but the value is not kept.
			Case 528
				If MessageVersion = 38 Then
					Sides.GetActive(piTag).OrderCapacity = psValue
				ElseIf MessageVersion = 31 Then
					OrderCapacity = psValue
				End If
			' The allocation values are passed through VB Trim, which strips leading and trailing
			' spaces; every other tag keeps its value exactly as received.
			Case 79
				Allocs.GetActive(piTag).AllocAccount = Trim(psValue)
			Case 209
				Allocs.GetActive(piTag).AllocHandlInst = Trim(psValue)
			Case 9196
				Allocs.GetActive(piTag).GiveUpClearingFirm = Trim(psValue)
			Case 80
				Allocs.GetActive(piTag).AllocQty = Trim(psValue)
			' Party tags always fill Parties, whatever the version; the separate 524-series tags
			' below fill NestedParties.
			Case 448
				Parties.GetActive(piTag).PartyID = psValue
			Case 447
				Parties.GetActive(piTag).PartyIDSource = psValue
			Case 452
				Parties.GetActive(piTag).PartyRole = psValue
			Case 2376
				Parties.GetActive(piTag).PartyRoleQualifier = psValue
			Case 524
				NestedParties.GetActive(piTag).PartyID = psValue
			Case 525
				NestedParties.GetActive(piTag).PartyIDSource = psValue
			Case 538
				NestedParties.GetActive(piTag).PartyRole = psValue
			Case 2384
				NestedParties.GetActive(piTag).PartyRoleQualifier = psValue
			Case 2594
				OrderAttributes.GetActive(piTag).OrderAttributeType = psValue
			Case 2595
				OrderAttributes.GetActive(piTag).OrderAttributeValue = psValue
			Case 76
				ExecBroker = psValue
			Case 111
				MaxFloor = psValue
			Case 100
				ExDestination = psValue
			Case 22
				SecurityIDSource = psValue
			Case 200
				MaturityMonthYear = psValue
			Case 205
				MaturityDay = psValue
			Case 201
				PutOrCall = psValue
			Case 202
				StrikePrice = psValue
			' One tag feeds two fields, so Rule80A and OrderCapacity always agree after tag 47 is
			' parsed, unless a later 528 changes OrderCapacity under version 31.
			Case 47
				Rule80A = psValue
				OrderCapacity = psValue
			Case 203
				CoveredOrUncovered = psValue
			Case 388
				DiscretionInst = psValue
			Case 389
				DiscretionOffset = psValue
			Case 841
				DiscretionMoveType = psValue
			Case 5941
				DirectedFirm = psValue
			Case 6818
				BrokerRoutingID = psValue
			' Every 336 appends, so sessions keep their received order and duplicates are kept;
			' the 386 count itself is not checked against the number of entries.
			Case 336
				TradingSessions.Add(psValue)
			Case 9324
				ClearingOptionalData = psValue
			Case 9370
				MultiLegPositionEffects = psValue
			Case 9371
				MultilegCoveredOrUncovered = psValue
			Case 9372
				MultilegStockClearingFirm = psValue
			Case 9321
				SecondaryClOrdID = psValue
			Case 9384
				AuctionContingency = psValue
			Case 9385
				AuctionID = psValue
			Case 9465
				OrderOrigin = psValue
			Case 9469
				ExtendedPriceType = psValue
			Case 526
				SecondaryClOrdID = psValue
			Case 1724
				OrderOrigin = psValue
			Case 5213
				OrderOrigin = psValue
			' Under version 38 a clearing instruction belongs to the current side entry; otherwise
			' each 577 adds one entry to the order-level ClearingInstructions list.
			Case 577
				If MessageVersion = 38 Then
					Sides.GetActive(piTag).ClearingInstruction = psValue
				Else
					ClearingInstructions.Add(psValue)
				End If
			' AccountCode follows the same version 38 split, so a LiffeUTP-style 6399 lands on the
			' order while a version 38 message puts it on a side.
			Case 6399
				If MessageVersion = 38 Then
					Sides.GetActive(piTag).AccountCode = psValue
				Else
					AccountCode = psValue
				End If
			Case 5003
				PostOrderIndicator = psValue
			Case 1028
				ManualOrderIndicator = psValue
			Case 581
				AccountType = psValue
			Case 582
				CustOrderCapacity = psValue
			Case 126
				ExpireTime = psValue
			Case 9121
				MemoField = psValue
			Case 1031
				CustOrderHandlingInst = psValue
			Case 207
				SecurityExchange = psValue
			Case 5789
				ClientInfo = psValue
			Case 1300
				MarketSegmentID = psValue
			Case 30048
				SimpleSecurityID = psValue
			Case 20021
				Sides.GetActive(piTag).LPRole = psValue
			Case 20096
				PartyIDTakeUpTradingFirm = psValue
			Case 20013
				PartyIDOrderOriginationFirm = psValue
			Case 20020
				EMM = psValue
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
			Case 10101
				TriggerPrice = psValue
			Case 5167
				TriggerPrice = psValue
			Case 10102
				ActivationType = psValue
			Case 10103
				ActivationValue = psValue
			Case 10104
				TriggerStop = psValue
			Case 10105
				TriggerStopTrail = psValue
			' Both self-match tag pairs collapse into one field each, so a message carrying both
			' 7928 and 9821 keeps whichever came last.
			Case 7928, 9821
				SelfMatchPreventionID = psValue
			Case 8000, 9822
				SelfMatchPreventionInstruction = psValue
			Case 21080
				OrdEntryType = psValue
			' 21081 is NonExecCIID for MessageVersion 38 and UserHandlingInstruction otherwise;
			' EuronextOptiq and CBOE write the tag from those two fields respectively.
			Case 21081
				If MessageVersion = 38 Then
					NonExecCIID = psValue
				Else
					UserHandlingInstruction = psValue
				End If
			Case 21097
				FrequentTraderID = psValue
			Case 1091
				PreTradeAnonymity = psValue
			Case 5000
				StpIdentifier = psValue
			Case 5001
				StpFlagsValue = psValue
			Case 5002
				CtiCode = psValue
			Case 5004
				OEOID = psValue
			Case 5109
				CorrespondentFirmNumber = psValue
			Case 5439
				CmtaFirmNumber = psValue
			Case 5440
				SubAccount = psValue
			Case 529
				OrderRestrictions = psValue
			' The 10048 to 10052 tags share fields with the 9700-series, 20000-series and
			' 21000-series tags, so the last regulatory tag of a given meaning decides the stored
			' value.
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
			Case 20053
				InvestmentDecision = psValue
			Case 20054
				NonExecutingBroker = psValue
			Case 21017
				DirectElectronicAccess = psValue
			Case 20074
				ExecutionDecisionAlgo = psValue
			Case 20077
				InvestmentDecisionAlgo = psValue
			Case 20075
				DeferralIndicator = psValue
			Case 20126
				CommodityDerivIndicator = psValue
			Case 21051
				TradingCapacity = psValue
			Case 7692
				RiskReset = psValue
			Case 7699
				CustomGroupID = psValue
			Case 25004
				OEOID = psValue
			Case 63
				SettlmntTyp = psValue
			Case 64
				FutSettDate = psValue
			Case 65
				SymbolSfx = psValue
			Case 470
				CountryOfIssue = psValue
			Case 106
				Issuer = psValue
			Case 114
				LocateReqd = psValue
			Case 152
				CashOrderQty = psValue
			Case 15
				Currency = psValue
			Case 376
				ComplianceID = psValue
			Case 23
				IOIid = psValue
			Case 117
				QuoteID = psValue
			Case 168
				EffectiveTime = psValue
			Case 12
				Commission = psValue
			Case 13
				CommType = psValue
			Case 121
				ForexReq = psValue
			Case 120
				SettlCurrency = psValue
			' Tag 211 is stored in PegDifference for every version, including messages whose
			' layout writes PegOffsetValuee under that tag.
			Case 211
				PegDifference = psValue
			Case 159
				AccruedInterestAmt = psValue
			Case 1029
				CustDirectedOrder = psValue
			Case 7116
				SORIndicator = psValue
			Case 1193
				SettlMethod = psValue
			Case 66
				ListID = psValue
			Case 5149
				Memo = psValue
			Case 819
				AvgPXIndicator = psValue
			Case 1731
				AvgPxGroupID = psValue
			Case 1598
				ClearingTradePriceType = psValue
			Case 21015
				STPAggressorIndicator = psValue
			Case 21016
				DisclosedQtyRandIndicator = psValue
			Case 21018
				CancelOnDisconnectIndicator = psValue
			Case 1094
				PegPriceType = psValue
			Case 20052
				DarkExecutionInstruction = psValue
			Case 20004
				UndisclosedPrice = psValue
			Case 1138
				DisplayQty = psValue
			Case 20005
				UndisclosedIcebergType = psValue
			Case 20175
				TriggeredStopTimeInForce = psValue
			Case 131
				QuoteReqID = psValue
			Case 21037
				RFQAnswerIndicator = psValue
			Case 21038
				RFQConfirmationIndicator = psValue
			Case 21800
				ConditionalOrderFlag = psValue
			Case 21801
				FRMARAMPLP = psValue
			Case 9478
				TradingCollarDollarValue = psValue
			' Group count tags are accepted but not stored, because the counts are recomputed from
			' the list sizes when the message is built. Listing them here keeps them from reaching
			' Case Else, so they still return True.
			Case 78, 386, 453, 539, 552, 576, 2593, 10010
			' Any tag that neither the base nor this Select recognises is reported as unhandled by
			' returning False.
			Case Else
				Return False
		End Select
		' Every matched case reaches this line, including the count tags and the 528 case that
		' drops its value.
		Return True
	End Function

	''' <summary>
	''' Renders the order as a single XML element named after MessageType, with base attributes
	''' first, then the scalar fields as attributes and the groups as child content added through
	''' each entry's AddMessageXML. It returns the element's OuterXml, which has no XML declaration
	''' because the document never gets one.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim doc As New Xml.XmlDocument()
		Dim root As Xml.XmlNode
		' The element name comes from MessageType.ToString, so it follows the message type name
		' rather than a fixed string.
		root = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		doc.AppendChild(root)
		SaveBaseAttributes(root)
		XMLUtil.SaveAttribute(root, "Account", Account)
		XMLUtil.SaveAttribute(root, "ClOrdID", ClOrdID)
		XMLUtil.SaveAttribute(root, "HandlInst", HandlInst)
		XMLUtil.SaveAttribute(root, "ExecInst", ExecInst)
		XMLUtil.SaveAttribute(root, "OrderQty", OrderQty)
		XMLUtil.SaveAttribute(root, "OrdType", OrdType)
		XMLUtil.SaveAttribute(root, "Price", Price)
		XMLUtil.SaveAttribute(root, "AbbreviatedPrice", AbbreviatedPrice)
		XMLUtil.SaveAttribute(root, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(root, "Side", Side)
		XMLUtil.SaveAttribute(root, "PositionEffect", PositionEffect)
		XMLUtil.SaveAttribute(root, "Symbol", Symbol)
		XMLUtil.SaveAttribute(root, "SecurityExchange", SecurityExchange)
		XMLUtil.SaveAttribute(root, "CFICode", CFICode)
		' Each leg is handed the root element itself, so legs are added directly under the order
		' element rather than inside a wrapper.
		For Each l As FIXInstrumentLeg In InstrumentLegs
			l.AddMessageXML(root)
		Next
		XMLUtil.SaveAttribute(root, "Text", Text)
		XMLUtil.SaveAttribute(root, "TimeInForce", TimeInForce)
		XMLUtil.SaveAttribute(root, "TransactTime", TransactTime)
		XMLUtil.SaveAttribute(root, "OpenClose", OpenClose)
		XMLUtil.SaveAttribute(root, "StopPx", StopPx)
		XMLUtil.SaveAttribute(root, "SecurityDesc", SecurityDesc)
		XMLUtil.SaveAttribute(root, "ClientID", ClientID)
		XMLUtil.SaveAttribute(root, "MinQty", MinQty)
		XMLUtil.SaveAttribute(root, "SecurityType", SecurityType)
		XMLUtil.SaveAttribute(root, "CustomerOrFirm", CustomerOrFirm)
		XMLUtil.SaveAttribute(root, "MaxShow", MaxShow)
		XMLUtil.SaveAttribute(root, "ExpireDate", ExpireDate)
		XMLUtil.SaveAttribute(root, "OmnibusAccount", OmnibusAccount)
		XMLUtil.SaveAttribute(root, "CtiCode", CtiCode)
		XMLUtil.SaveAttribute(root, "FeeBilling", FeeBilling)
		XMLUtil.SaveAttribute(root, "GiveUpFirm", GiveUpFirm)
		XMLUtil.SaveAttribute(root, "CmtaGiveupCD", CmtaGiveupCD)
		XMLUtil.SaveAttribute(root, "PostExecutionAllocation", PostExecutionAllocation)
		XMLUtil.SaveAttribute(root, "CorrelationClOrdID", CorrelationClOrdID)
		XMLUtil.SaveAttribute(root, "OriginatorUserId", OriginatorUserId)
		XMLUtil.SaveAttribute(root, "ClearingAccount", ClearingAccount)
		XMLUtil.SaveAttribute(root, "ClearingFirm", ClearingFirm)
		XMLUtil.SaveAttribute(root, "AccountCode", AccountCode)
		XMLUtil.SaveAttribute(root, "CustomerAccountRefId", CustomerAccountRefId)
		XMLUtil.SaveAttribute(root, "ExecBroker", ExecBroker)
		XMLUtil.SaveAttribute(root, "MaxFloor", MaxFloor)
		XMLUtil.SaveAttribute(root, "ExDestination", ExDestination)
		XMLUtil.SaveAttribute(root, "SecurityIDSource", SecurityIDSource)
		XMLUtil.SaveAttribute(root, "MaturityMonthYear", MaturityMonthYear)
		XMLUtil.SaveAttribute(root, "MaturityDay", MaturityDay)
		XMLUtil.SaveAttribute(root, "MaturityDate", MaturityDate)
		XMLUtil.SaveAttribute(root, "PutOrCall", PutOrCall)
		XMLUtil.SaveAttribute(root, "StrikePrice", StrikePrice)
		XMLUtil.SaveAttribute(root, "Rule80A", Rule80A)
		XMLUtil.SaveAttribute(root, "OrderCapacity", OrderCapacity)
		XMLUtil.SaveAttribute(root, "CoveredOrUncovered", CoveredOrUncovered)
		XMLUtil.SaveAttribute(root, "DiscretionInst", DiscretionInst)
		XMLUtil.SaveAttribute(root, "DiscretionOffset", DiscretionOffset)
		XMLUtil.SaveAttribute(root, "DiscretionMoveType", DiscretionMoveType)
		XMLUtil.SaveAttribute(root, "DirectedFirm", DirectedFirm)
		XMLUtil.SaveAttribute(root, "BrokerRoutingID", BrokerRoutingID)
		XMLUtil.SaveAttribute(root, "ClearingOptionalData", ClearingOptionalData)
		XMLUtil.SaveAttribute(root, "MultiLegPositionEffects", MultiLegPositionEffects)
		XMLUtil.SaveAttribute(root, "MultilegCoveredOrUncovered", MultilegCoveredOrUncovered)
		XMLUtil.SaveAttribute(root, "MultilegStockClearingFirm", MultilegStockClearingFirm)
		XMLUtil.SaveAttribute(root, "SecondaryClOrdID", SecondaryClOrdID)
		XMLUtil.SaveAttribute(root, "AuctionContingency", AuctionContingency)
		XMLUtil.SaveAttribute(root, "AuctionID", AuctionID)
		XMLUtil.SaveAttribute(root, "OrderOrigin", OrderOrigin)
		XMLUtil.SaveAttribute(root, "ExtendedPriceType", ExtendedPriceType)
		XMLUtil.SaveAttribute(root, "PriceType", PriceType)
		XMLUtil.SaveAttribute(root, "TradeInputSource", TradeInputSource)
		XMLUtil.SaveAttribute(root, "TradeInputDevice", TradeInputDevice)
		XMLUtil.SaveAttribute(root, "CustOrderCapacity", CustOrderCapacity)
		XMLUtil.SaveAttribute(root, "ClientInfo", ClientInfo)
		XMLUtil.SaveAttribute(root, "PostingAction", PostingAction)
		XMLUtil.SaveAttribute(root, "PostOrderIndicator", PostOrderIndicator)
		XMLUtil.SaveAttribute(root, "ManualOrderIndicator", ManualOrderIndicator)
		XMLUtil.SaveAttribute(root, "AccountType", AccountType)
		XMLUtil.SaveAttribute(root, "ExpireTime", ExpireTime)
		XMLUtil.SaveAttribute(root, "MemoField", MemoField)
		XMLUtil.SaveAttribute(root, "MarketSegmentID", MarketSegmentID)
		XMLUtil.SaveAttribute(root, "SimpleSecurityID", SimpleSecurityID)
		XMLUtil.SaveAttribute(root, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
		XMLUtil.SaveAttribute(root, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
		XMLUtil.SaveAttribute(root, "PartyIDBeneficiary", PartyIDBeneficiary)
		XMLUtil.SaveAttribute(root, "ApplSeqIndicator", ApplSeqIndicator)
		XMLUtil.SaveAttribute(root, "PriceValidityCheckType", PriceValidityCheckType)
		XMLUtil.SaveAttribute(root, "TradingSessionSubID", TradingSessionSubID)
		XMLUtil.SaveAttribute(root, "TradingCapacity", TradingCapacity)
		XMLUtil.SaveAttribute(root, "RegulatoryText", RegulatoryText)
		XMLUtil.SaveAttribute(root, "FreeText1", FreeText1)
		XMLUtil.SaveAttribute(root, "FreeText2", FreeText2)
		XMLUtil.SaveAttribute(root, "FreeText3", FreeText3)
		XMLUtil.SaveAttribute(root, "TrailingDelta", TrailingDelta)
		XMLUtil.SaveAttribute(root, "TriggerPrice", TriggerPrice)
		XMLUtil.SaveAttribute(root, "TriggerStop", TriggerStop)
		XMLUtil.SaveAttribute(root, "TriggerStopTrail", TriggerStopTrail)
		XMLUtil.SaveAttribute(root, "ActivationType", ActivationType)
		XMLUtil.SaveAttribute(root, "ActivationValue", ActivationValue)
		XMLUtil.SaveAttribute(root, "SelfMatchPreventionID", SelfMatchPreventionID)
		XMLUtil.SaveAttribute(root, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction)
		XMLUtil.SaveAttribute(root, "OrdEntryType", OrdEntryType)
		XMLUtil.SaveAttribute(root, "UserHandlingInstruction", UserHandlingInstruction)
		XMLUtil.SaveAttribute(root, "StpIdentifier", StpIdentifier)
		XMLUtil.SaveAttribute(root, "StpFlagsValue", StpFlagsValue)
		' OEOID is saved under the attribute name OperatorID, so anything reading this XML has to
		' look for that name, not OEOID.
		XMLUtil.SaveAttribute(root, "OperatorID", OEOID)
		XMLUtil.SaveAttribute(root, "CorrespondentFirmNumber", CorrespondentFirmNumber)
		XMLUtil.SaveAttribute(root, "CmtaFirmNumber", CmtaFirmNumber)
		XMLUtil.SaveAttribute(root, "SubAccount", SubAccount)
		' Allocations, parties, order attributes and sides are each handed the root directly, so
		' their output sits beside one another under the order element.
		For Each a As FIXAlloc In Allocs
			a.AddMessageXML(root)
		Next
		For Each p As FIXParty In Parties
			p.AddMessageXML(root)
		Next
		' Nested parties go inside a NestedPartyIDs wrapper so they stay distinguishable from the
		' top-level parties, which are handed the root itself. The wrapper is created only when
		' there is at least one nested party.
		If NestedParties.Count > 0 Then
			Dim c As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "NestedPartyIDs", "")
			root.AppendChild(c)
			For Each p As FIXParty In NestedParties
				p.AddMessageXML(c)
			Next
		End If
		For Each a As FIXOrderAttribute In OrderAttributes
			a.AddMessageXML(root)
		Next
		For Each s As FIXSide In Sides
			s.AddMessageXML(root)
		Next
		' Each session gets its own TradingSessions element holding one TradingSession attribute,
		' so three sessions produce three sibling elements rather than one list element.
		For Each ts As String In TradingSessions
			Dim c As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "TradingSessions", "")
			root.AppendChild(c)
			XMLUtil.SaveAttribute(c, "TradingSession", ts)
		Next
		' Clearing instructions follow the same one-element-per-value pattern, each element
		' carrying a single ClearingInstruction attribute.
		For Each ci As String In ClearingInstructions
			Dim c As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "ClearingInstructions", "")
			root.AppendChild(c)
			XMLUtil.SaveAttribute(c, "ClearingInstruction", ci)
		Next
		' Attributes saved after the child elements still belong to the root element, since XML
		' attributes are not ordered against child nodes.
		XMLUtil.SaveAttribute(root, "CustOrderHandlingInst", CustOrderHandlingInst)
		XMLUtil.SaveAttribute(root, "PreTradeAnonymity", PreTradeAnonymity)
		XMLUtil.SaveAttribute(root, "FrequentTraderID", FrequentTraderID)
		XMLUtil.SaveAttribute(root, "DirectElectronicAccess", DirectElectronicAccess)
		XMLUtil.SaveAttribute(root, "LiquidityProvision", LiquidityProvision)
		XMLUtil.SaveAttribute(root, "ClientBranchCountry", ClientBranchCountry)
		XMLUtil.SaveAttribute(root, "CommodityDerivIndicator", CommodityDerivIndicator)
		XMLUtil.SaveAttribute(root, "InvestmentDecision", InvestmentDecision)
		XMLUtil.SaveAttribute(root, "ExecutionDecision", ExecutionDecision)
		XMLUtil.SaveAttribute(root, "ClientIDCode", ClientIDCode)
		XMLUtil.SaveAttribute(root, "MiFIDID", MiFIDID)
		XMLUtil.SaveAttribute(root, "OrderRestrictions", OrderRestrictions)
		XMLUtil.SaveAttribute(root, "RFQPrice", RFQPrice)
		XMLUtil.SaveAttribute(root, "RFQQuantity", RFQQuantity)
		XMLUtil.SaveAttribute(root, "NonExecutingBroker", NonExecutingBroker)
		XMLUtil.SaveAttribute(root, "ExecutionDecisionAlgo", ExecutionDecisionAlgo)
		XMLUtil.SaveAttribute(root, "InvestmentDecisionAlgo", InvestmentDecisionAlgo)
		XMLUtil.SaveAttribute(root, "DeferralIndicator", DeferralIndicator)
		XMLUtil.SaveAttribute(root, "RiskReset", RiskReset)
		XMLUtil.SaveAttribute(root, "CustomGroupID", CustomGroupID)
		XMLUtil.SaveAttribute(root, "SettlmntTyp", SettlmntTyp)
		XMLUtil.SaveAttribute(root, "FutSettDate", FutSettDate)
		XMLUtil.SaveAttribute(root, "SymbolSfx", SymbolSfx)
		XMLUtil.SaveAttribute(root, "CountryOfIssue", CountryOfIssue)
		XMLUtil.SaveAttribute(root, "Issuer", Issuer)
		XMLUtil.SaveAttribute(root, "LocateReqd", LocateReqd)
		XMLUtil.SaveAttribute(root, "CashOrderQty", CashOrderQty)
		XMLUtil.SaveAttribute(root, "Currency", Currency)
		XMLUtil.SaveAttribute(root, "IOIid", IOIid)
		XMLUtil.SaveAttribute(root, "QuoteID", QuoteID)
		XMLUtil.SaveAttribute(root, "EffectiveTime", EffectiveTime)
		XMLUtil.SaveAttribute(root, "Commission", Commission)
		XMLUtil.SaveAttribute(root, "CommType", CommType)
		XMLUtil.SaveAttribute(root, "ForexReq", ForexReq)
		XMLUtil.SaveAttribute(root, "SettlCurrency", SettlCurrency)
		XMLUtil.SaveAttribute(root, "PegDifference", PegDifference)
		XMLUtil.SaveAttribute(root, "AccruedInterestAmt", AccruedInterestAmt)
		XMLUtil.SaveAttribute(root, "CustDirectedOrder", CustDirectedOrder)
		XMLUtil.SaveAttribute(root, "SORIndicator", SORIndicator)
		XMLUtil.SaveAttribute(root, "SettlMethod", SettlMethod)
		XMLUtil.SaveAttribute(root, "ListID", ListID)
		XMLUtil.SaveAttribute(root, "Memo", Memo)
		XMLUtil.SaveAttribute(root, "AvgPXIndicator", AvgPXIndicator)
		XMLUtil.SaveAttribute(root, "AvgPxGroupID", AvgPxGroupID)
		XMLUtil.SaveAttribute(root, "ClearingTradePriceType", ClearingTradePriceType)
		XMLUtil.SaveAttribute(root, "LastCapacity", LastCapacity)
		XMLUtil.SaveAttribute(root, "NonExecCIID", NonExecCIID)
		XMLUtil.SaveAttribute(root, "EMM", EMM)
		XMLUtil.SaveAttribute(root, "STPAggressorIndicator", STPAggressorIndicator)
		XMLUtil.SaveAttribute(root, "DisclosedQtyRandIndicator", DisclosedQtyRandIndicator)
		XMLUtil.SaveAttribute(root, "CancelOnDisconnectIndicator", CancelOnDisconnectIndicator)
		XMLUtil.SaveAttribute(root, "PegPriceType", PegPriceType)
		XMLUtil.SaveAttribute(root, "PegOffsetValuee", PegOffsetValuee)
		XMLUtil.SaveAttribute(root, "DarkExecutionInstruction", DarkExecutionInstruction)
		XMLUtil.SaveAttribute(root, "UndisclosedPrice", UndisclosedPrice)
		XMLUtil.SaveAttribute(root, "DisplayQty", DisplayQty)
		XMLUtil.SaveAttribute(root, "UndisclosedIcebergType", UndisclosedIcebergType)
		XMLUtil.SaveAttribute(root, "TriggeredStopTimeInForce", TriggeredStopTimeInForce)
		XMLUtil.SaveAttribute(root, "QuoteReqID", QuoteReqID)
		XMLUtil.SaveAttribute(root, "RFQAnswerIndicator", RFQAnswerIndicator)
		XMLUtil.SaveAttribute(root, "RFQConfirmationIndicator", RFQConfirmationIndicator)
		XMLUtil.SaveAttribute(root, "ConditionalOrderFlag", ConditionalOrderFlag)
		XMLUtil.SaveAttribute(root, "FRMARAMPLP", FRMARAMPLP)
		XMLUtil.SaveAttribute(root, "TradingCollarDollarValue", TradingCollarDollarValue)
		' OuterXml serialises the root and everything appended under it; the XmlDocument itself is
		' not returned.
		Return root.OuterXml
	End Function

End Class
