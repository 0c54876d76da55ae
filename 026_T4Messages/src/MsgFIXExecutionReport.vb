' Models a FIX execution report as a flat set of public string fields plus repeating-group lists,
' and converts it between three forms. InitMessageData resets every field and recreates the lists.
' ParseTag fills the fields one tag at a time, after the base class has had first claim on each
' tag. BuildMessageBytes writes the fields back as tag/value pairs, with the field set and order
' chosen by MessageVersion, and BuildMessageXML dumps nearly all of them as attributes and child
' elements. Because one field often backs several tag numbers, the tag a value is written under
' depends on the version branch, not on the tag it was read from.
Imports System.Xml

''' <summary>
''' No value is private: every tag value lives in a public field declared at the end of the class.
''' Values set directly by callers and values filled by ParseTag are therefore the same to both
''' builders, which read the fields at the moment they run.
''' </summary>
Public Class MsgFIXExecutionReport
	Inherits MsgFIXBase

	''' <summary>
	''' Creates an empty report with the execution-report message type and the order category. No
	''' version or data is supplied, so MessageVersion and the field contents are whatever the base
	''' constructor leaves them.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.FIXExecutionReport, MessageCategory.Order)
	End Sub
	''' <summary>
	''' Passes the version and the raw bytes to the base constructor together with the fixed type
	''' and category. Any decoding of pbData happens there; the ParseTag override below is where
	''' this class turns individual tags into field values.
	''' </summary>
	Public Sub New(piMessageVersion As Short, pbData As Byte())
		MyBase.New(MessageType.FIXExecutionReport, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Resets the message to its empty state: string fields become empty strings and each group
	''' list is replaced with a new empty one. Both builders call Count and For Each on the lists
	''' without a Nothing check, so every list must exist before they run; a list left as Nothing
	''' would throw NullReferenceException. SequenceWithinMillis, NoLegExecutions,
	''' CrossExecutionType and OriginalSecondaryExecID are not assigned here, so they keep whatever
	''' value they had before the reset.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		' Runs the base reset before this class's fields, so the values the base class owns are
		' cleared together with the report body.
		BaseInitMessageData()

		Account = "" '1
		AvgPx = ""
		ClOrdID = "" '11
		CumQty = ""
		ExecID = "" '17
		ExecRefID = ""  '19
		ExecTransType = "" '20
		LastPx = "" '31
		LastParPx = "" '669
		LastQty = "" '32
		OrderID = "" '37
		OrderQty = "" '38
		OrdStatus = "" '39
		OrdType = "" '40
		OrigClOrdID = "" '41
		Price = "" '44
		SecurityID = "" '48
		Side = "" '54
		Symbol = "" '55
		CFICode = ""
		InstrumentLegs = New GroupList(Of FIXInstrumentLeg)
		Text = "" '58
		TimeInForce = "" '59
		ExecInst = "" '18
		TransactTime = "" '60
		TradeDate = "" '75
		StopPx = "" '99
		OrdRejReason = "" '103
		SecurityDesc = "" '107
		MinQty = "" '110
		ExecType = "" '150
		MDTradeEntryID = "" '37711
		LeavesQty = "" '151
		SecurityType = "" '167
		MaxShow = "" '210
		ContraTrader = "" '337
		ContraBroker = "" '375
		ContraTradeQty = "" '437
		ContraTradeTime = "" '438
		ExpireDate = "" '432
		CorrelationClOrdID = "" 'LSE:9717
		PurgeGroup = "" 'LSE:7699
		TradingCollarDollarValue = "" 'LSE:9478
		ClientId = "" '109
		OriginatorUserId = "" '9139
		OrderState = "" '9175
		MultiLegReportingType = "" '442
		ClearingFirm = "" '439
		ClearingAccount = "" '440
		SecondaryExecID = "" '527
		AggressorIndicator = "" '1057
		TotalNumSecurites = "" '393

		' Allocs receives tag 79, 366 and 661 values through GetActive while parsing. Three
		' version branches write it as a 78 count group, each with a different set of per-entry
		' fields.
		Allocs = New GroupList(Of FIXAlloc)

		ExecBroker = "" '76
		TradeLegs = New GroupList(Of FIXTradeLeg)
		TraderId = "" '10012
		LiquidityIndicator = "" '9120

		Parties = New GroupList(Of FIXParty)

		SecondaryOrderID = "" '198

		SecurityIDSource = "" '22
		MaturityMonthYear = ""
		MaturityDay = ""
		PutOrCall = ""
		StrikePrice = "" '202
		SecurityExchange = "" '207

		DiscretionInst = ""
		DiscretionOffset = ""
		Rule80A = ""
		CustomerOrFirm = ""
		LastMkt = ""
		TradingSessionID = ""
		DayOrderQty = ""
		DayCumQty = ""
		DayAvgPx = ""
		HandlInst = "" '21
		OpenClose = "" '77
		ApplicationQueueDepth = "" '6699

		ClearingOptionalData = "" '9324
		MultiLegPositionEffects = "" '9370
		MultilegCoveredOrUncovered = "" '9371
		MultilegStockClearingFirm = "" '9372
		OrderOrigin = "" '9465
		LastBustShares = "" '9368

		CxlQty = "" '84
		PriceProtectionScope = "" '9369
		TradeLiquidityIndicator = "" '9730

		ExecutionInformation = "" '9433
		ExecRestatementReason = "" '378
		ExecTypeReason = "" '2431

		CrossID = "" '548
		TradeID = "" '1003
		ComplexTradeID = "" '1004
		ClOrdLinkID = "" '583
		PriceType = "" '423
		ReturnCode = "" '5555
		QtyDelta = "" '8011
		CrossType = "" '549
		LastRptRequested = ""  '912
		SecondaryClOrdID = "" '526
		PackageID = "" '5883
		RiskID = "" '5837
		MatchingCode = "" '8002
		TradeInputDevice = "" '579
		OtherParty = "" '6397
		OrderCapacity = "" '528
		TradeInputSource = "" '578

		' A new List is created rather than the old one cleared, so instructions collected for a
		' previous message cannot carry over into the next parse, and any reference a caller kept
		' to the old list is no longer this message's list.
		ClearingInstructions = New List(Of String)

		AccountCode = "" '6399
		CustOrderCapacity = "" '582
		ClientInfo = "" '5789
		PostingAction = "" '7443

		OtherLegSecurityIDSource = "" '7489
		OtherLegSecurityID = "" '7773
		OtherLegReferenceNo = "" '7774
		OtherLegLastPx = "" '7775

		MassStatusReqID = "" '584
		PostOrderIndicator = "" '5003
		ManualOrderIndicator = "" '1028
		AccountType = "" '581
		ExpireTime = "" '126

		MemoField = "" '9121
		Memo = "" '5149

		SelectTradeID = "" '10022

		MaxFloor = "" '111
		DiscretionMoveType = "" '841
		DiscretionOffsetType = "" '842
		CopyMessageIndicator = "" '797

		TradeCondition = "" '277
		CustOrderHandlingInst = "" '1031

		TrdRegTSEntryTime = "" '21009
		TrdRegTSTimePriority = "" '21008
		ProductComplex = "" '1227
		MarketSegmentID = "" '1300
		Triggered = "" '1823

		PartyIDEnteringTrader = "" '20036
		PartyIDEnteringFirm = "" '20007
		PartyIDExecutingUnit = "" '20059
		PartyIDSessionID = "" '20055
		PartyIDExecutingTrader = "" '20012
		TradingCapacity = "" '10051
		TradingSessionSubID = "" '625
		ApplSeqIndicator = "" '28703
		PartyIDTakeUpTradingFirm = "" '20096
		PartyIDOrderOriginationFirm = "" '20013
		PartyIDBeneficiary = "" '20032

		RegulatoryText = "" '25015
		FreeText1 = "" '25007
		FreeText2 = "" '25008
		FreeText3 = "" '25009

		TrailingDelta = "" '10100
		TriggerPrice = "" '10101
		TriggerStop = "" '10104
		TriggerStopTrail = "" '10105
		ActivationType = "" '10102
		ActivationValue = "" '10103
		ContingencyType = "" '1385

		ListID = "" '66

		' One field backs three self-match-prevention ID tags. ParseTag stores any of 2362, 7928
		' or 9821 here, and the output tag is picked by the version branch: reading 7928=X and
		' then building in the branch that writes 9821 emits 9821 with X.
		SelfMatchPreventionID = "" '2362 7928 9821
		SelfMatchPreventionInstruction = "" '8000 9822
		DealAdjustIndicator = "" '9124

		Fills = New GroupList(Of FIXFill)
		Legs = New GroupList(Of FIXLeg)

		PreTradeAnonymity = "" '1091
		DeliveryStartDate = "" '9520
		DeliveryEndDate = "" '9521

		VariancePrice = "" '21050
		VarianceSize = "" '21051
		TradeThroughAlertTypes = "" '21098
		CxlRejReason = ""  '102

		ExecutionReportID = "" '5017
		BustQty = "" '5014
		UnderlyingPx = "" '810
		OptionDelta = "" '811
		Volatility = "" '1188
		ExpirationTimeValue = "" '1189
		RiskFreeRate = "" '1190
		LinkExecID = "" '9527
		OrderRestrictions = "" '529
		InvestmentDecision = "" '10048
		ExecutionDecision = "" '10049
		DirectElectronicAccess = "" '10050
		' WaiverIndicator is filled from 8013 or 20124, whichever arrives last in the message, and
		' is written back as 8013 or 20124 depending on the branch that builds the output.
		WaiverIndicator = "" '8013 20124
		ClientBranchCountry = "" '10052
		' CommodityDerivIndicator is filled from 20126 and 20023 for every version, and from 9703
		' only for the version tested in ParseTag's 9703 case; for any other version, 9703 goes to
		' OriginalSecondaryExecID instead.
		CommodityDerivIndicator = "" '20126 20023 9703
		ClientIDCode = "" '20051 9706
		NonExecutingBroker = "" '20054
		ExecutionDecisionAlgo = "" '20074
		InvestmentDecisionAlgo = "" '20077
		DeferralIndicator = "" '20075
		SSTISystem = "" '21052
		ESCBMembership = "" '21053 21096
		PackageIndicator = "" '21054
		PassiveOrder = "" '21055
		DeleteReason = "" '285

		TrdType = "" '828
		NoContraBrokers = "" '382
		TradeLiquidityIndicator = ""
		FeeCode = "" '9882
		ModifySequence = "" '9617
		OrigSession = "" '9687
		OrigCompID = "" '9688
		OrigSubID = "" '9689
		MassCancelID = "" '7695
		CancelledOrderCount = "" '7696
		CTICode = "" '9702
		OperatorId = "" '25004

		ClearingPrice = "" '21050
		ClearingSize = "" '21051
		ClearingSymbol = "" '21052

		SettlmntTyp = "" '63
		FutSettDate = "" '64
		SymbolSfx = "" '65
		Product = "" '460
		MaturityDate = "" '541
		IssueDate = "" '225
		Factor = "" '228
		CountryOfIssue = "" '470
		Issuer = "" '106
		DatedDate = "" '873
		CouponRate = "" '223
		CashOrderQty = "" '152
		PegDifference = "" '211
		Currency = "" '15
		ComplianceID = "" '376
		EffectiveTime = "" '168
		LastSpotRate = "" '194
		LastForwardPoints = "" '195
		LastCapacity = "" '29
		ReportToExch = "" '113
		Spread = "" '218
		BenchmarkPrice = "" '662
		BenchmarkPriceType = "" '663
		BenchmarkSecurityID = "" '699
		BenchmarkSecurityIDSource = "" '761
		YieldType = "" '235
		Yield = "" '236
		GrossTradeAmt = "" '381
		NumDaysInterest = "" '157
		AccruedInterestAmt = "" '159
		IndexRatio = "" '5925
		NetMoney = "" '118
		SettlCurrAmt = "" '119
		SettlementCurrency = "" '120
		SettlCurrFxRate = "" '155
		SettlCurrFxRateCalc = "" '156

		OrderQty2 = "" '192
		CoveredOrUncovered = "" '203
		CustDirectedOrder = "" '1029
		LegRefID = "" '654
		SettlMethod = "" '1193

		SecurityAltIDs = New GroupList(Of FIXSecurityAltID)

		TrdMatchID = "" '880

		OptAttribute = "" '206
		ContractMultiplier = "" '231
		PegOffsetType = "" '836
		PegScope = "" '840
		MinQtyMethod = "" '1822
		MaxPriceLevels = "" '1090
		LastLiquidityInd = "" '851
		PresentValue = "" '25002
		IndicativeType = "" '25021
		InvitationRef = "" '25023
		AlgorithmName = "" '7111
		RemoteAlgorithmName = "" '7112
		StartTime = "" '7113
		SORIndicator = "" '7116
		LiquiditySource = "" '7117
		MinimumDisplayQuantity = "" '7132
		TradeReportingIndicator = "" '2524
		AbbreviatedPrice = "" '5474
		NumOfLots = "" '9018
		LiquidityProvision = "" '9702
		MiFIDID = "" '9707

		ValueChecks = New GroupList(Of FIXValueCheck)
		RegulatoryTradeIDs = New GroupList(Of FIXRegulatoryTradeID)

		OrderAttributes = New GroupList(Of FIXOrderAttribute)

		AvgPXIndicator = "" '819
		AvgPxGroupID = "" '1731
		ClearingTradePriceType = "" '1598

		' *************************************************
		' LIFFE EURONEXT UTP messages
		' *************************************************
		ClientMessageSendingTime = "" '21005
		OEGINFromMember = "" '5979
		OEGOUTToME = "" '7764
		BookINTime = "" '21002
		BookOUTTime = "" '21003
		OEGINFromME = "" '7765

		EMM = "" '20020
		OrderPriority = "" '21004
		DarkExecutionInstruction = "" '20052
		ParentExecID = "" '21094
		ParentSecurityID = "" '21093
		UndisclosedPrice = "" '20004
		DisplayQty = "" '1138
		UndisclosedIcebergType = "" '20005
		TriggeredStopTimeInForce = "" '20175
		QuoteRedID = "" '131
		RFQAnswerIndicator = "" '21037
		RFQConfirmationIndicator = "" '21038

		ConditionalOrderFlag = "" '21800
		FRMARAMPLP = "" '21801

		AckPhase = "" '21013
		AckQualifiers = "" '21014
		TradeType = "" '21010
		ExecPhase = "" '21023
		TradeQualifier = "" '21080

		OEPartitionID = "" '21019
		LogicalAccessID = "" '21021

		STPAggressorIndicator = "" '21015
		DisclosedQtyRandIndicator = "" '21016
		CancelOnDisconnectIndicator = "" '21018
		PegPriceType = "" '1094
		' PegOffsetValue shares tag 211 with PegDifference. ParseTag sets both from one 211 value,
		' and two different branches each write 211 from one of the two fields.
		PegOffsetValue = "" '211

		ErrorCode = "" '9955
		CollarRejType = "" '9962

		BreachedCollarPrice = "" '21001
		LISTransactionID = "" '21085

		EvaluatedPrice = "" '21802
		MessagePriceNotation = "" '21803
		FinalSecurityID = "" '21805
		FinalExecID = "" '21806
		KillReason = "" '21807

		OrderHandlingInstSource = "" '1032

		' **
		' cboe
		' **
		TransactDetails = "" '9123
		ExchangeRejectCode = "" '9058
		AcceptanceTime = "" '9060

		WorkingIndicator = "" '636
		ReplacedByOrder = "" '30011
		ReplacedOrder = "" '30012
		OrderChainID = "" '31037
		OrderPlacementTime = "" '30028

		UnsolicitedIndicator = ""

		ParentRegulatoryTradeID = "" '21807

		' Sides and NestedParties are filled only through GetActive in ParseTag, and a single
		' branch writes them as its 552 and 539 groups. BuildMessageXML wraps each in a container
		' element, but only when the list has entries.
		Sides = New GroupList(Of FIXSide)
		NestedParties = New GroupList(Of FIXParty)
	End Sub

	''' <summary>
	''' Builds the wire form in three steps: the base output, then this report's tags for the
	''' current MessageVersion, then ASCII bytes. AddTag calls write into the shared StringBuilder
	''' in call order, so moving a call changes the tag order in the output. The last Boolean
	''' argument differs between calls and its effect is decided inside AddTag. Group count tags are
	''' passed False everywhere except the 1907 count in one branch.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oSB As New System.Text.StringBuilder

		' The base portion is appended first, so every version-specific body follows it in the
		' same buffer.
		oSB.Append(BaseBuildMessage)

		Dim oVersion As FIXUtil.FixMessageVersion = CType(MessageVersion, FIXUtil.FixMessageVersion)

		Select Case oVersion

			' Branch that starts with OrderID before ClOrdID, writes the regulatory values under
			' 9700 to 9707, and is the version ParseTag tests for tag 9703. It writes no repeating
			' groups, so Parties, TradeLegs or Allocs parsed into the message do not appear in its
			' output.
			Case FIXUtil.FixMessageVersion.ICE
				AddTag(oSB, "37", OrderID, False) '37
				AddTag(oSB, "11", ClOrdID, True) '11
				AddTag(oSB, "41", OrigClOrdID, True) '41
				AddTag(oSB, "109", ClientId, False) '109
				AddTag(oSB, "9139", OriginatorUserId, False) 'Added 8/12/08
				AddTag(oSB, "17", ExecID, False) '17
				AddTag(oSB, "18", ExecInst, True) '18
				AddTag(oSB, "20", ExecTransType, False) '20
				AddTag(oSB, "19", ExecRefID, False) '19
				AddTag(oSB, "150", ExecType, False) '150
				AddTag(oSB, "39", OrdStatus, False) '39
				AddTag(oSB, "103", OrdRejReason, True) '103
				AddTag(oSB, "55", Symbol, False) '55
				AddTag(oSB, "54", Side, False) '54
				AddTag(oSB, "38", OrderQty, True) '38
				AddTag(oSB, "167", SecurityType, True) '167
				AddTag(oSB, "201", PutOrCall, False) '201
				AddTag(oSB, "202", StrikePrice, False) '202
				AddTag(oSB, "378", ExecRestatementReason, False) '378
				AddTag(oSB, "828", TrdType, True) '828
				AddTag(oSB, "210", MaxShow, True) '210
				AddTag(oSB, "40", OrdType, True) '40
				AddTag(oSB, "44", Price, True) '44
				AddTag(oSB, "423", PriceType, True) '423
				AddTag(oSB, "662", BenchmarkPrice, True) '662
				AddTag(oSB, "663", BenchmarkPriceType, True) '663
				AddTag(oSB, "99", StopPx, True) '99
				AddTag(oSB, "9175", OrderState, True) '9175
				AddTag(oSB, "9120", LiquidityIndicator, True)
				AddTag(oSB, "59", TimeInForce, True) '59
				AddTag(oSB, "432", ExpireDate, True) '432
				AddTag(oSB, "151", LeavesQty, False) '151
				AddTag(oSB, "14", CumQty, False) '14
				AddTag(oSB, "6", AvgPx, False) '6
				AddTag(oSB, "31", LastPx, True) '31
				AddTag(oSB, "669", LastParPx, True) '669
				AddTag(oSB, "32", LastQty, True) '32
				AddTag(oSB, "60", TransactTime, True) '60
				AddTag(oSB, "442", MultiLegReportingType, True) '442
				AddTag(oSB, "527", SecondaryExecID, True) '527
				AddTag(oSB, "9527", LinkExecID, True) '9527
				AddTag(oSB, "548", CrossID, True) '548
				AddTag(oSB, "549", CrossType, True) '549
				AddTag(oSB, "439", ClearingFirm, True) '439
				AddTag(oSB, "440", ClearingAccount, True) '440
				AddTag(oSB, "8013", WaiverIndicator, True)
				AddTag(oSB, "9121", MemoField, True)
				AddTag(oSB, "9018", NumOfLots, True)
				AddTag(oSB, "9028", SequenceWithinMillis, True)
				AddTag(oSB, "9029", NoLegExecutions, True)
				AddTag(oSB, "9520", DeliveryStartDate, True)
				AddTag(oSB, "9521", DeliveryEndDate, True)
				AddTag(oSB, "9405", CrossExecutionType, True)
				AddTag(oSB, "58", Text, True) '58
				AddTag(oSB, "285", DeleteReason, True) '285
				' DirectElectronicAccess and TradingCapacity go out under 9700 and 9701 in this
				' branch instead of 10050 and 10051. ParseTag maps both pairs of tags to the same
				' two fields.
				AddTag(oSB, "9700", DirectElectronicAccess, True) '10050
				AddTag(oSB, "9701", TradingCapacity, True) '10051
				AddTag(oSB, "9702", LiquidityProvision, True)
				AddTag(oSB, "9703", CommodityDerivIndicator, True)
				AddTag(oSB, "9704", InvestmentDecision, True)
				AddTag(oSB, "9705", ExecutionDecision, True)
				AddTag(oSB, "9706", ClientIDCode, True) '9706
				AddTag(oSB, "9707", MiFIDID, True)
				AddTag(oSB, "1031", CustOrderHandlingInst, True) '1031
				AddTag(oSB, "1028", ManualOrderIndicator, True) '1028
				AddTag(oSB, "9821", SelfMatchPreventionID, True) ' 11/23/2009
				AddTag(oSB, "9822", SelfMatchPreventionInstruction, True)
				AddTag(oSB, "9124", DealAdjustIndicator, True)
				AddTag(oSB, "9123", TransactDetails, True)
				AddTag(oSB, "9058", ExchangeRejectCode, True)
				AddTag(oSB, "9060", AcceptanceTime, True)

			' Branch that writes its opening fields mostly in ascending tag order. It is the only
			' branch that emits OriginalSecondaryExecID, under 9703, and the only one that writes
			' the Fills group; self-match prevention goes out as 7928 and 8000.
			Case FIXUtil.FixMessageVersion.CME

				AddTag(oSB, "1", Account, False) '1
				AddTag(oSB, "6", AvgPx, False) '6
				AddTag(oSB, "11", ClOrdID, False) '11
				AddTag(oSB, "14", CumQty, False) '14
				AddTag(oSB, "17", ExecID, False) '17
				AddTag(oSB, "19", ExecRefID, False) '19
				AddTag(oSB, "20", ExecTransType, False) '20
				AddTag(oSB, "31", LastPx, False) '31
				AddTag(oSB, "32", LastQty, False) '32
				AddTag(oSB, "37", OrderID, False) '37
				AddTag(oSB, "38", OrderQty, False) '38
				AddTag(oSB, "39", OrdStatus, False) '39
				AddTag(oSB, "40", OrdType, False) '40
				AddTag(oSB, "41", OrigClOrdID, False) '41
				AddTag(oSB, "44", Price, False) '44
				AddTag(oSB, "48", SecurityID, False) '48
				AddTag(oSB, "54", Side, False) '54
				AddTag(oSB, "55", Symbol, False) '55
				AddTag(oSB, "58", Text, False) '58
				AddTag(oSB, "59", TimeInForce, False) '59
				AddTag(oSB, "60", TransactTime, False) '60
				AddTag(oSB, "75", TradeDate, False) '75
				AddTag(oSB, "99", StopPx, False) '99
				AddTag(oSB, "103", OrdRejReason, False) '103
				AddTag(oSB, "107", SecurityDesc, False) '107
				AddTag(oSB, "110", MinQty, False) '110
				AddTag(oSB, "150", ExecType, False) '150
				AddTag(oSB, "37711", MDTradeEntryID, False) '37711
				AddTag(oSB, "151", LeavesQty, False) '151
				AddTag(oSB, "167", SecurityType, False) '167
				AddTag(oSB, "210", MaxShow, False) '210
				AddTag(oSB, "337", ContraTrader, False) '337
				AddTag(oSB, "375", ContraBroker, False) '375
				AddTag(oSB, "432", ExpireDate, False) '432
				AddTag(oSB, "9717", CorrelationClOrdID, False)
				AddTag(oSB, "1057", AggressorIndicator, False)
				AddTag(oSB, "527", SecondaryExecID, False) '527
				' OriginalSecondaryExecID gets a value only from a 9703 tag parsed under a version
				' other than the one that reads 9703 as CommodityDerivIndicator.
				AddTag(oSB, "9703", OriginalSecondaryExecID, True)
				AddTag(oSB, "393", TotalNumSecurites, False) '393

				AddTag(oSB, "1028", ManualOrderIndicator, False)

				' The 78 count is written only when there is at least one allocation, and each
				' entry contributes just its AllocAccount under 79. With two allocations the
				' output is 78 carrying 2, then 79 for the first entry and 79 for the second.
				If Allocs.Count > 0 Then
					AddTag(oSB, "78", Allocs.Count, False)

					For Each alloc As FIXAlloc In Allocs
						AddTag(oSB, "79", alloc.AllocAccount, False)
					Next
				End If
				AddTag(oSB, "76", ExecBroker, False)

				AddTag(oSB, "1031", CustOrderHandlingInst, True) '1031
				AddTag(oSB, "378", ExecRestatementReason, True)
				AddTag(oSB, "7928", SelfMatchPreventionID, True) ' 11/23/2009
				AddTag(oSB, "8000", SelfMatchPreventionInstruction, True)
				AddTag(oSB, "1091", PreTradeAnonymity, True)
				AddTag(oSB, "810", UnderlyingPx, True)
				AddTag(oSB, "811", OptionDelta, True)
				AddTag(oSB, "1188", Volatility, True)
				AddTag(oSB, "1189", ExpirationTimeValue, True)
				AddTag(oSB, "1190", RiskFreeRate, True)

				' Each fill contributes four tags in the fixed order 1363, 1364, 1365, 1622, after
				' the 1362 count. FillMatchID and FillLiquidityInd, which ParseTag also fills, are
				' not written here but do appear in the XML.
				If Fills.Count > 0 Then
					AddTag(oSB, "1362", Fills.Count, False) 'NoFills

					For Each fill As FIXFill In Fills
						AddTag(oSB, "1363", fill.FillExecID, False)
						AddTag(oSB, "1364", fill.FillPx, False)
						AddTag(oSB, "1365", fill.FillQty, False)
						AddTag(oSB, "1622", fill.FillYieldType, False)
					Next
				End If

				AddTag(oSB, "5149", Memo, True)
				AddTag(oSB, "819", AvgPXIndicator, True)
				AddTag(oSB, "1731", AvgPxGroupID, True)
				AddTag(oSB, "1598", ClearingTradePriceType, True)

			' Branch that opens with SelectTradeID and places the party group between the order
			' IDs and the execution fields. CFICode, the instrument-leg group and the trade-leg
			' group follow the symbol, before side, time and quantities.
			Case FIXUtil.FixMessageVersion.LME

				AddTag(oSB, "10022", SelectTradeID, True) '10022

				AddTag(oSB, "37", OrderID, False) '37
				AddTag(oSB, "11", ClOrdID, True) '11

				' Party entries go out as 448, 452, 447, with role before source. This differs
				' from the 448, 447, 452 order used by most other branches that write parties.
				If Parties.Count > 0 Then
					AddTag(oSB, "453", Parties.Count, False) 'NoPartyIDs
					For Each party As FIXParty In Parties
						AddTag(oSB, "448", party.PartyID, False) '448
						AddTag(oSB, "452", party.PartyRole, False) '452
						AddTag(oSB, "447", party.PartyIDSource, True) '447
					Next
				End If

				AddTag(oSB, "41", OrigClOrdID, True) '41
				AddTag(oSB, "375", ContraBroker, True) '375

				AddTag(oSB, "17", ExecID, False) '17
				AddTag(oSB, "19", ExecRefID, True)
				AddTag(oSB, "150", ExecType, False) '150
				AddTag(oSB, "111", MaxFloor, True) '111
				AddTag(oSB, "39", OrdStatus, False) '39
				AddTag(oSB, "529", OrderRestrictions, False)
				AddTag(oSB, "40", OrdType, False) '40
				AddTag(oSB, "103", OrdRejReason, True) '103
				AddTag(oSB, "378", ExecRestatementReason, False) '378
				AddTag(oSB, "55", Symbol, False) '55

				AddTag(oSB, "461", CFICode, False) '461

				' The 10010 count is passed to AddTag even when InstrumentLegs is empty, with a
				' count of 0 and no entries after it; whether that zero appears is up to AddTag.
				' Each entry writes 10004, 10000, 541 and 10001 in that order.
				AddTag(oSB, "10010", InstrumentLegs.Count, False) 'NoInstrLegs
				For Each leg As FIXInstrumentLeg In InstrumentLegs
					AddTag(oSB, "10004", leg.PromptType, False) '10004
					AddTag(oSB, "10000", leg.MaturityRollingPrompt, True) '10000
					AddTag(oSB, "541", leg.MaturityDate, True) '541
					AddTag(oSB, "10001", leg.MaturityAveragePrompt, True) '10001
				Next

				AddTag(oSB, "202", StrikePrice, True) '202
				AddTag(oSB, "54", Side, False) '54
				AddTag(oSB, "60", TransactTime, True) '60
				AddTag(oSB, "38", OrderQty, True) '38
				AddTag(oSB, "44", Price, True) '44
				AddTag(oSB, "5474", AbbreviatedPrice, True) '5474

				AddTag(oSB, "99", StopPx, True) '99
				AddTag(oSB, "59", TimeInForce, True) '59
				AddTag(oSB, "126", ExpireTime, True) '126
				AddTag(oSB, "432", ExpireDate, True) '432
				AddTag(oSB, "18", ExecInst, True) '18
				AddTag(oSB, "32", LastQty, True) '32
				AddTag(oSB, "31", LastPx, True) '31
				AddTag(oSB, "151", LeavesQty, False) '151
				AddTag(oSB, "14", CumQty, False) '14
				AddTag(oSB, "6", AvgPx, False) '6
				AddTag(oSB, "389", DiscretionOffset, True) '389
				AddTag(oSB, "841", DiscretionMoveType, True) '841
				AddTag(oSB, "842", DiscretionOffsetType, True) '842
				AddTag(oSB, "797", CopyMessageIndicator, True) '797

				AddTag(oSB, "277", TradeCondition, True) '277
				AddTag(oSB, "58", Text, True) '58

				' The 555 leg count is likewise passed without an emptiness check. Each entry's
				' LegLastQty goes out under 10003, one of the three tags ParseTag reads into that
				' field.
				AddTag(oSB, "555", TradeLegs.Count, False) 'NoLegs
				For Each Leg As FIXTradeLeg In TradeLegs
					AddTag(oSB, "600", Leg.LegSymbol, False) '600
					AddTag(oSB, "608", Leg.LegCFICode, True) '608
					AddTag(oSB, "10005", Leg.LegPromptType, True) '10005
					AddTag(oSB, "10002", Leg.LegMaturityRollingPrompt, True) '10002
					AddTag(oSB, "611", Leg.LegMaturityDate, True) '611
					AddTag(oSB, "624", Leg.LegSide, True) '624
					AddTag(oSB, "10003", Leg.LegLastQty, True) '10003
					AddTag(oSB, "10055", Leg.LegAbbreviatedPrice, True) '10055
					AddTag(oSB, "637", Leg.LegLastPx, True) '637
				Next

				AddTag(oSB, "10012", TraderId, True) '10012
				AddTag(oSB, "10048", InvestmentDecision, True)
				AddTag(oSB, "10049", ExecutionDecision, True)
				' This branch writes DirectElectronicAccess and TradingCapacity under 10050 and
				' 10051, the tags their declarations name.
				AddTag(oSB, "10050", DirectElectronicAccess, False)
				AddTag(oSB, "10051", TradingCapacity, False)
				AddTag(oSB, "10052", ClientBranchCountry, True)

				AddTag(oSB, "20023", CommodityDerivIndicator, True)
				AddTag(oSB, "1057", AggressorIndicator, True)
				AddTag(oSB, "581", AccountType, True)

			' Branch with the smallest group handling: parties carry only 448 and 452, so a
			' PartyIDSource parsed from 447 is not written back by this version.
			Case FIXUtil.FixMessageVersion.NADEX

				AddTag(oSB, "37", OrderID, False) '37
				AddTag(oSB, "11", ClOrdID, False) '11
				AddTag(oSB, "41", OrigClOrdID, True) '41

				If Parties.Count > 0 Then
					AddTag(oSB, "453", Parties.Count, False) 'NoPartyIDs
					For Each party As FIXParty In Parties
						AddTag(oSB, "448", party.PartyID, False) '448
						AddTag(oSB, "452", party.PartyRole, False) '452
					Next
				End If

				AddTag(oSB, "17", ExecID, False) '17
				AddTag(oSB, "150", ExecType, False) '150
				AddTag(oSB, "39", OrdStatus, False) '39
				AddTag(oSB, "103", OrdRejReason, True) '103
				AddTag(oSB, "581", AccountType, False) '581
				AddTag(oSB, "55", Symbol, False) '55
				AddTag(oSB, "54", Side, False) '54

				AddTag(oSB, "38", OrderQty, False) '38
				AddTag(oSB, "40", OrdType, False) '40
				AddTag(oSB, "44", Price, False) '44
				AddTag(oSB, "99", StopPx, True) '99
				AddTag(oSB, "59", TimeInForce, False) '59
				AddTag(oSB, "32", LastQty, True) '32
				AddTag(oSB, "31", LastPx, True) '31
				AddTag(oSB, "151", LeavesQty, False) '151
				AddTag(oSB, "14", CumQty, False) '14
				AddTag(oSB, "6", AvgPx, False) '6
				AddTag(oSB, "60", TransactTime, True) '60
				AddTag(oSB, "58", Text, True) '58
				AddTag(oSB, "126", ExpireTime, True) '126
				AddTag(oSB, "582", CustOrderCapacity, True) '582
				AddTag(oSB, "5003", PostOrderIndicator, True) '5003

			' Branch with no repeating groups. Besides the core order fields it writes the option
			' identification tags 200 to 207, the day totals 424 to 426, and the contra fields
			' 337, 375, 437 and 438 near the end.
			Case FIXUtil.FixMessageVersion.CBOE

				AddTag(oSB, "37", OrderID, False) '37
				AddTag(oSB, "198", SecondaryOrderID, False) '198
				AddTag(oSB, "11", ClOrdID, False) '11
				AddTag(oSB, "109", ClientId, False)
				AddTag(oSB, "76", ExecBroker, False) '76

				AddTag(oSB, "17", ExecID, False) '17
				AddTag(oSB, "19", ExecRefID, True) '19
				AddTag(oSB, "20", ExecTransType, False) '20
				AddTag(oSB, "150", ExecType, False) '150
				AddTag(oSB, "39", OrdStatus, False) '39
				AddTag(oSB, "1", Account, False) '1
				AddTag(oSB, "55", Symbol, False) '55
				AddTag(oSB, "48", SecurityID, False) '48
				AddTag(oSB, "22", SecurityIDSource, False) '22
				AddTag(oSB, "167", SecurityType, False) '167
				AddTag(oSB, "200", MaturityMonthYear, False) '200
				AddTag(oSB, "205", MaturityDay, False) '205
				AddTag(oSB, "201", PutOrCall, False) '201
				AddTag(oSB, "202", StrikePrice, False) '202
				AddTag(oSB, "207", SecurityExchange, False) '207
				AddTag(oSB, "107", SecurityDesc, False) '107
				AddTag(oSB, "54", Side, False) '54
				AddTag(oSB, "38", OrderQty, False) '38
				AddTag(oSB, "40", OrdType, False) '40
				AddTag(oSB, "44", Price, False) '44
				AddTag(oSB, "99", StopPx, True) '99
				AddTag(oSB, "388", DiscretionInst, True) '388
				AddTag(oSB, "389", DiscretionOffset, True) '389
				AddTag(oSB, "59", TimeInForce, False) '59
				AddTag(oSB, "18", ExecInst, True) '18
				AddTag(oSB, "47", Rule80A, True) '47
				AddTag(oSB, "204", CustomerOrFirm, True) '204
				AddTag(oSB, "32", LastQty, True) '32
				AddTag(oSB, "31", LastPx, True) '31
				AddTag(oSB, "30", LastMkt, True) '30
				AddTag(oSB, "336", TradingSessionID, True) '336
				AddTag(oSB, "151", LeavesQty, False) '151
				AddTag(oSB, "14", CumQty, False) '14
				AddTag(oSB, "6", AvgPx, False) '6
				AddTag(oSB, "424", DayOrderQty, False) '424
				AddTag(oSB, "425", DayCumQty, False) '425
				AddTag(oSB, "426", DayAvgPx, False) '426
				AddTag(oSB, "60", TransactTime, True) '60
				AddTag(oSB, "21", HandlInst, True) '21
				AddTag(oSB, "110", MinQty, False) '110
				AddTag(oSB, "77", OpenClose, False) '77
				AddTag(oSB, "58", Text, True) '58
				AddTag(oSB, "439", ClearingFirm, True)
				AddTag(oSB, "440", ClearingAccount, True)
				AddTag(oSB, "442", MultiLegReportingType, True) '442
				AddTag(oSB, "6699", ApplicationQueueDepth, True) '6699
				AddTag(oSB, "9324", ClearingOptionalData, True) '9324
				AddTag(oSB, "9370", MultiLegPositionEffects, True) '9370
				AddTag(oSB, "9371", MultilegCoveredOrUncovered, True) '9371
				AddTag(oSB, "9372", MultilegStockClearingFirm, True) '9372
				AddTag(oSB, "9433", ExecutionInformation, False) '9433
				AddTag(oSB, "9465", OrderOrigin, True)
				AddTag(oSB, "21050", VariancePrice, True)
				AddTag(oSB, "21051", VarianceSize, True)
				AddTag(oSB, "21098", TradeThroughAlertTypes, True) '21098
				AddTag(oSB, "9368", LastBustShares, True)
				AddTag(oSB, "84", CxlQty, True)
				AddTag(oSB, "102", CxlRejReason, True)
				AddTag(oSB, "103", OrdRejReason, True)
				AddTag(oSB, "9369", PriceProtectionScope, True)
				AddTag(oSB, "9730", TradeLiquidityIndicator, True)
				AddTag(oSB, "337", ContraTrader, False) '337
				AddTag(oSB, "375", ContraBroker, False) '375
				AddTag(oSB, "437", ContraTradeQty, False) '437
				AddTag(oSB, "438", ContraTradeTime, False) '438
				AddTag(oSB, "378", ExecRestatementReason, False) '378

			' Branch in which every call passes True except the one for 9689. It is the only
			' branch that writes SendingTime under 52 and the ClearingPrice, ClearingSize and
			' ClearingSymbol fields.
			Case FIXUtil.FixMessageVersion.CFEBats

				AddTag(oSB, "52", SendingTime, True)
				AddTag(oSB, "75", TradeDate, True)
				AddTag(oSB, "20", ExecTransType, True) '20
				AddTag(oSB, "17", ExecID, True) '17
				AddTag(oSB, "527", SecondaryExecID, True) '527
				AddTag(oSB, "442", MultiLegReportingType, True)
				AddTag(oSB, "19", ExecRefID, True)
				AddTag(oSB, "150", ExecType, True) '150
				AddTag(oSB, "378", ExecRestatementReason, True)
				AddTag(oSB, "828", TrdType, True)
				AddTag(oSB, "11", ClOrdID, True)
				AddTag(oSB, "41", OrigClOrdID, True)
				AddTag(oSB, "37", OrderID, True)
				AddTag(oSB, "382", NoContraBrokers, True)
				AddTag(oSB, "375", ContraBroker, True)
				AddTag(oSB, "39", OrdStatus, True) '39
				AddTag(oSB, "103", OrdRejReason, True) '103
				AddTag(oSB, "1", Account, True)
				AddTag(oSB, "59", TimeInForce, True)
				AddTag(oSB, "439", ClearingFirm, True)
				AddTag(oSB, "440", ClearingAccount, True)
				AddTag(oSB, "55", Symbol, True) '55
				AddTag(oSB, "200", MaturityMonthYear, True)
				AddTag(oSB, "205", MaturityDay, True)
				AddTag(oSB, "167", SecurityType, True)
				AddTag(oSB, "54", Side, True)
				AddTag(oSB, "38", OrderQty, True)
				AddTag(oSB, "424", DayOrderQty, True)
				AddTag(oSB, "14", CumQty, True)
				AddTag(oSB, "425", DayCumQty, True)
				AddTag(oSB, "151", LeavesQty, True)
				AddTag(oSB, "32", LastQty, True)
				AddTag(oSB, "44", Price, True)
				AddTag(oSB, "31", LastPx, True) '31
				AddTag(oSB, "6", AvgPx, True)
				AddTag(oSB, "426", DayAvgPx, True)
				AddTag(oSB, "99", StopPx, True)
				AddTag(oSB, "198", SecondaryOrderID, True)
				AddTag(oSB, "9730", TradeLiquidityIndicator, True)
				AddTag(oSB, "9882", FeeCode, True)
				AddTag(oSB, "9617", ModifySequence, True)
				AddTag(oSB, "9688", OrigCompID, True)
				AddTag(oSB, "9689", OrigSubID, False)
				AddTag(oSB, "60", TransactTime, True)
				AddTag(oSB, "58", Text, True)
				AddTag(oSB, "7695", MassCancelID, True)
				AddTag(oSB, "7696", CancelledOrderCount, True)
				AddTag(oSB, "9702", CTICode, True)
				AddTag(oSB, "1028", ManualOrderIndicator, True)
				AddTag(oSB, "25004", OperatorId, True)
				AddTag(oSB, "47", Rule80A, True)
				AddTag(oSB, "77", OpenClose, True)
				AddTag(oSB, "21050", ClearingPrice, True)
				AddTag(oSB, "21051", ClearingSize, True)
				AddTag(oSB, "21052", ClearingSymbol, True)

			' Branch that writes OrderOrigin under 5213, the clearing-instruction group from the
			' plain string list, and parties in 448, 447, 452 order. It also writes a block of
			' regulatory values under tags 20051 to 21055, several of them the same fields that
			' other branches write under 97xx or 100xx tags.
			Case FIXUtil.FixMessageVersion.LiffeUTP

				AddTag(oSB, "11", ClOrdID, True) 'ClOrdID
				AddTag(oSB, "41", OrigClOrdID, True) 'OrigClOrdID
				AddTag(oSB, "37", OrderID, False) 'OrderID
				AddTag(oSB, "548", CrossID, True) 'CrossID
				AddTag(oSB, "17", ExecID, False) 'ExecID
				AddTag(oSB, "19", ExecRefID, True) 'ExecRefID
				AddTag(oSB, "1003", TradeID, True) 'TradeID
				AddTag(oSB, "60", TransactTime, True) 'TransactTime
				AddTag(oSB, "583", ClOrdLinkID, True) 'ClOrdLinkID
				AddTag(oSB, "423", PriceType, True) 'PriceType
				AddTag(oSB, "31", LastPx, True) 'LastPx
				AddTag(oSB, "44", Price, True) 'Price
				AddTag(oSB, "99", StopPx, True) 'StopPx
				AddTag(oSB, "5555", ReturnCode, False) 'ReturnCode
				AddTag(oSB, "432", ExpireDate, True) 'ExpireDate
				AddTag(oSB, "14", CumQty, False) 'CumQty
				AddTag(oSB, "32", LastQty, True) 'LastQty
				AddTag(oSB, "38", OrderQty, True) 'OrderQty
				AddTag(oSB, "110", MinQty, True) 'MinQty
				AddTag(oSB, "151", LeavesQty, False) '151
				AddTag(oSB, "8011", QtyDelta, True) 'QtyDelta
				AddTag(oSB, "103", OrdRejReason, True) 'OrdRejReason
				AddTag(oSB, "336", TradingSessionID, True) 'TradingSessionID
				AddTag(oSB, "549", CrossType, True) 'CrossType
				AddTag(oSB, "58", Text, True) 'Text
				AddTag(oSB, "584", MassStatusReqID, True) 'MassStatusReqID
				AddTag(oSB, "912", LastRptRequested, True) 'LastRptRequested
				AddTag(oSB, "526", SecondaryClOrdID, True) 'SecondaryClOrdID
				AddTag(oSB, "22", SecurityIDSource, False) 'SecurityIDSource
				AddTag(oSB, "48", SecurityID, False) 'SecurityID
				AddTag(oSB, "1", Account, True) 'Account
				AddTag(oSB, "5883", PackageID, True) 'PackageID
				AddTag(oSB, "198", SecondaryOrderID, True) 'SecondaryOrderID
				AddTag(oSB, "5837", RiskID, True) 'RiskID
				AddTag(oSB, "8002", MatchingCode, True) 'MatchingCode
				AddTag(oSB, "579", TradeInputDevice, True) 'TradeInputDevice
				AddTag(oSB, "6397", OtherParty, True) 'OtherParty
				AddTag(oSB, "39", OrdStatus, False) '39
				AddTag(oSB, "40", OrdType, True) '40
				AddTag(oSB, "54", Side, False) '54
				AddTag(oSB, "59", TimeInForce, True) '59
				AddTag(oSB, "150", ExecType, False) '150
				AddTag(oSB, "5213", OrderOrigin, True) '5213
				AddTag(oSB, "528", OrderCapacity, True) '528
				AddTag(oSB, "578", TradeInputSource, True) '578

				' ClearingInstructions holds bare strings, so the group is its count under 576
				' followed by one 577 per string. A list holding A and B gives 576 with 2, then
				' 577 with A and 577 with B.
				If ClearingInstructions.Count > 0 Then
					AddTag(oSB, "576", ClearingInstructions.Count, False)
					For Each ClearingInstruction As String In ClearingInstructions
						AddTag(oSB, "577", ClearingInstruction, False)
					Next
				End If

				AddTag(oSB, "6399", AccountCode, True) '6399
				AddTag(oSB, "582", CustOrderCapacity, True) '582
				AddTag(oSB, "5789", ClientInfo, True) '5789

				If Parties.Count > 0 Then
					AddTag(oSB, "453", Parties.Count, False) 'NoPartyIDs
					For Each party As FIXParty In Parties
						AddTag(oSB, "448", party.PartyID, False) '448
						AddTag(oSB, "447", party.PartyIDSource, False) '447
						AddTag(oSB, "452", party.PartyRole, False)
					Next
				End If

				AddTag(oSB, "7443", PostingAction, True) '7443
				AddTag(oSB, "7489", OtherLegSecurityIDSource, True) '7489
				AddTag(oSB, "7773", OtherLegSecurityID, True) '7773
				AddTag(oSB, "7774", OtherLegReferenceNo, True) '7774
				AddTag(oSB, "7775", OtherLegLastPx, True) '7775
				AddTag(oSB, "20051", ClientIDCode, True) '20051
				AddTag(oSB, "20128", ExecutionDecision, True) '20128
				AddTag(oSB, "20053", InvestmentDecision, True) '20053
				AddTag(oSB, "20054", NonExecutingBroker, True) '20054
				AddTag(oSB, "21017", DirectElectronicAccess, True) '21017
				AddTag(oSB, "20074", ExecutionDecisionAlgo, True) '20074
				AddTag(oSB, "20077", InvestmentDecisionAlgo, True) '20077
				AddTag(oSB, "20075", DeferralIndicator, True) '20075
				AddTag(oSB, "20124", WaiverIndicator, True) '20124
				AddTag(oSB, "20126", CommodityDerivIndicator, True) '20126
				AddTag(oSB, "21051", TradingCapacity, True) '21051
				AddTag(oSB, "21052", SSTISystem, True) '21052
				AddTag(oSB, "21053", ESCBMembership, True) '21053
				AddTag(oSB, "21054", PackageIndicator, True) '21054

				AddTag(oSB, "21055", PassiveOrder, True) '21055

				' The 555 leg count is passed even for an empty list. Each leg writes LegLastQty
				' under 1418, while other branches write the same field under 10003 or 687.
				AddTag(oSB, "555", TradeLegs.Count, False) 'NoLegs
				For Each Leg As FIXTradeLeg In TradeLegs
					AddTag(oSB, "603", Leg.LegSecurityIDSource, True) '603
					AddTag(oSB, "602", Leg.LegSecurityID, True) '602
					AddTag(oSB, "637", Leg.LegLastPx, True) '637
					AddTag(oSB, "1418", Leg.LegLastQty, True) '1418
				Next

			' Branch with the widest field set, including bond, benchmark and settlement fields.
			' It writes these repeating groups: value checks 1868, regulatory trade IDs 1907,
			' alternative security IDs 454, legs 555 with nested parties 539 inside each leg,
			' parties 453, allocations 78 and order attributes 2593.
			Case FIXUtil.FixMessageVersion.Fidessa

				AddTag(oSB, "37", OrderID, False)
				AddTag(oSB, "198", SecondaryOrderID, True)
				AddTag(oSB, "526", SecondaryClOrdID, True)
				AddTag(oSB, "11", ClOrdID, True)
				AddTag(oSB, "527", SecondaryExecID, True)
				AddTag(oSB, "41", OrigClOrdID, True)

				' Each value check is written as a type/action pair under 1869 and 1870 after the
				' 1868 count, and only when the list has entries.
				If ValueChecks.Count > 0 Then
					AddTag(oSB, "1868", ValueChecks.Count, False)
					For Each valCheck As FIXValueCheck In ValueChecks
						AddTag(oSB, "1869", valCheck.ValueCheckType, False)
						AddTag(oSB, "1870", valCheck.ValueCheckAction, False)
					Next
				End If

				' Regulatory trade IDs give 1903 then 1906 per entry in this branch, without the
				' 2411 leg reference that another branch adds.
				If RegulatoryTradeIDs.Count > 0 Then
					AddTag(oSB, "1907", RegulatoryTradeIDs.Count, False)
					For Each regTrade As FIXRegulatoryTradeID In RegulatoryTradeIDs
						AddTag(oSB, "1903", regTrade.RegulatoryTradeID, False)
						AddTag(oSB, "1906", regTrade.RegulatoryTradeIDType, False)
					Next
				End If

				AddTag(oSB, "66", ListID, True)
				AddTag(oSB, "17", ExecID, False)
				AddTag(oSB, "19", ExecRefID, True)
				AddTag(oSB, "150", ExecType, False)
				AddTag(oSB, "39", OrdStatus, True)
				AddTag(oSB, "103", OrdRejReason, True)
				AddTag(oSB, "378", ExecRestatementReason, True)
				AddTag(oSB, "2431", ExecTypeReason, True)
				AddTag(oSB, "1", Account, True)
				AddTag(oSB, "63", SettlmntTyp, True)
				AddTag(oSB, "64", FutSettDate, True)
				AddTag(oSB, "55", Symbol, False)
				AddTag(oSB, "65", SymbolSfx, True)
				AddTag(oSB, "48", SecurityID, True)
				AddTag(oSB, "22", SecurityIDSource, True)

				' Alternative IDs follow the security ID and its source; each entry gives 455 then
				' 456 after the 454 count.
				If SecurityAltIDs.Count > 0 Then

					AddTag(oSB, "454", SecurityAltIDs.Count, False) 'NoSecurityAltID

					For Each securityAltID As FIXSecurityAltID In SecurityAltIDs
						AddTag(oSB, "455", securityAltID.SecurityAltID, False)
						AddTag(oSB, "456", securityAltID.SecurityAltIDSource, False)
					Next
				End If

				AddTag(oSB, "460", Product, True)
				AddTag(oSB, "461", CFICode, True)
				AddTag(oSB, "167", SecurityType, True)
				AddTag(oSB, "200", MaturityMonthYear, True)
				AddTag(oSB, "541", MaturityDate, True)
				AddTag(oSB, "225", IssueDate, True)
				AddTag(oSB, "228", Factor, True)
				AddTag(oSB, "470", CountryOfIssue, True)
				AddTag(oSB, "202", StrikePrice, True)
				AddTag(oSB, "206", OptAttribute, True)
				AddTag(oSB, "231", ContractMultiplier, True)
				AddTag(oSB, "207", SecurityExchange, True)
				AddTag(oSB, "106", Issuer, True)
				AddTag(oSB, "107", SecurityDesc, True)
				AddTag(oSB, "1300", MarketSegmentID, True)
				AddTag(oSB, "873", DatedDate, True)
				AddTag(oSB, "54", Side, False)
				AddTag(oSB, "223", CouponRate, True)
				AddTag(oSB, "38", OrderQty, True)
				AddTag(oSB, "152", CashOrderQty, True)
				AddTag(oSB, "40", OrdType, True)
				AddTag(oSB, "423", PriceType, True)
				AddTag(oSB, "44", Price, True)
				AddTag(oSB, "99", StopPx, True)
				AddTag(oSB, "211", PegDifference, True)
				AddTag(oSB, "836", PegOffsetType, True)
				AddTag(oSB, "840", PegScope, True)
				AddTag(oSB, "388", DiscretionInst, True)
				AddTag(oSB, "389", DiscretionOffset, True)
				AddTag(oSB, "15", Currency, True)
				AddTag(oSB, "376", ComplianceID, True)
				AddTag(oSB, "59", TimeInForce, True)
				AddTag(oSB, "168", EffectiveTime, True)
				AddTag(oSB, "432", ExpireDate, True)
				AddTag(oSB, "126", ExpireTime, True)
				AddTag(oSB, "18", ExecInst, True)
				AddTag(oSB, "528", OrderCapacity, True)
				AddTag(oSB, "529", OrderRestrictions, True)
				AddTag(oSB, "32", LastQty, True)
				AddTag(oSB, "31", LastPx, True)
				AddTag(oSB, "669", LastParPx, True)
				AddTag(oSB, "194", LastSpotRate, True)
				AddTag(oSB, "195", LastForwardPoints, True)
				AddTag(oSB, "30", LastMkt, True)
				AddTag(oSB, "336", TradingSessionID, True)
				AddTag(oSB, "29", LastCapacity, True)
				AddTag(oSB, "151", LeavesQty, False)
				AddTag(oSB, "14", CumQty, False)
				AddTag(oSB, "6", AvgPx, False)
				AddTag(oSB, "75", TradeDate, True)
				AddTag(oSB, "424", DayOrderQty, True)
				AddTag(oSB, "425", DayCumQty, True)
				AddTag(oSB, "426", DayAvgPx, True)
				AddTag(oSB, "60", TransactTime, True)
				AddTag(oSB, "113", ReportToExch, True)
				AddTag(oSB, "218", Spread, True)
				AddTag(oSB, "662", BenchmarkPrice, True)
				AddTag(oSB, "663", BenchmarkPriceType, True)
				AddTag(oSB, "699", BenchmarkSecurityID, True)
				AddTag(oSB, "761", BenchmarkSecurityIDSource, True)
				AddTag(oSB, "235", YieldType, True)
				AddTag(oSB, "236", Yield, True)
				AddTag(oSB, "381", GrossTradeAmt, True)
				AddTag(oSB, "157", NumDaysInterest, True)
				AddTag(oSB, "159", AccruedInterestAmt, True)
				AddTag(oSB, "5925", IndexRatio, True)
				AddTag(oSB, "118", NetMoney, True)
				AddTag(oSB, "119", SettlCurrAmt, True)
				AddTag(oSB, "120", SettlementCurrency, True)
				AddTag(oSB, "155", SettlCurrFxRate, True)
				AddTag(oSB, "156", SettlCurrFxRateCalc, True)
				AddTag(oSB, "21", HandlInst, True)
				AddTag(oSB, "110", MinQty, True)
				AddTag(oSB, "1822", MinQtyMethod, True)
				AddTag(oSB, "1090", MaxPriceLevels, True)
				AddTag(oSB, "111", MaxFloor, True)
				AddTag(oSB, "77", OpenClose, True)
				AddTag(oSB, "58", Text, True)
				AddTag(oSB, "1091", PreTradeAnonymity, True)
				AddTag(oSB, "192", OrderQty2, True)
				AddTag(oSB, "203", CoveredOrUncovered, True)
				AddTag(oSB, "204", CustomerOrFirm, True)
				AddTag(oSB, "439", ClearingFirm, True)
				AddTag(oSB, "440", ClearingAccount, True)
				AddTag(oSB, "442", MultiLegReportingType, True)
				AddTag(oSB, "851", LastLiquidityInd, True)

				' Legs are written only when present. Each leg writes its fields from 600 to 565,
				' then its own nested-party group, then 654 to 637, so the nested parties sit
				' inside the leg entry. The order of these calls must be kept for a reader to
				' attach the nested group to the right leg.
				If TradeLegs.Count > 0 Then
					AddTag(oSB, "555", TradeLegs.Count, False) 'NoLegs

					For Each Leg As FIXTradeLeg In TradeLegs

						AddTag(oSB, "600", Leg.LegSymbol, False)
						AddTag(oSB, "602", Leg.LegSecurityID, False)
						AddTag(oSB, "603", Leg.LegSecurityIDSource, False)
						AddTag(oSB, "607", Leg.LegProduct, True)
						AddTag(oSB, "608", Leg.LegCFICode, True)
						AddTag(oSB, "609", Leg.LegSecurityType, True)
						AddTag(oSB, "610", Leg.LegMaturityMonthYear, True)
						AddTag(oSB, "611", Leg.LegMaturityDate, True)
						AddTag(oSB, "612", Leg.LegStrikePrice, True)
						AddTag(oSB, "613", Leg.LegOptAttribute, True)
						AddTag(oSB, "614", Leg.LegContractMultiplier, True)
						AddTag(oSB, "620", Leg.LegSecurityDesc, True)
						AddTag(oSB, "623", Leg.LegRatioQty, True)
						AddTag(oSB, "624", Leg.LegSide, True)
						AddTag(oSB, "564", Leg.LegPositionEffect, True)
						AddTag(oSB, "565", Leg.LegCoveredOrUncovered, True)

						' NestedPartyIDs belongs to the leg being written. A leg without nested
						' parties emits no 539, while a leg with two emits 539 carrying 2,
						' followed by two 524/525/535 triples, before that leg's 654.
						If Leg.NestedPartyIDs.Count > 0 Then
							AddTag(oSB, "539", Leg.NestedPartyIDs.Count, False) 'NoNestedPartyIDs

							For Each party As FIXParty In Leg.NestedPartyIDs
								AddTag(oSB, "524", party.PartyID, False)
								AddTag(oSB, "525", party.PartyIDSource, False)
								AddTag(oSB, "535", party.PartyRole, False)
							Next
						End If

						AddTag(oSB, "654", Leg.LegRefID, True)
						AddTag(oSB, "566", Leg.LegPrice, True)
						AddTag(oSB, "587", Leg.LegSettlmntType, True)
						AddTag(oSB, "588", Leg.LegFutSettDate, True)
						AddTag(oSB, "637", Leg.LegLastPx, True)

					Next
				End If
				AddTag(oSB, "1029", CustDirectedOrder, True)

				' Top-level parties follow CustDirectedOrder and use the 448, 447, 452 order, each
				' entry passed False.
				If Parties.Count > 0 Then
					AddTag(oSB, "453", Parties.Count, False) 'NoPartyIDs

					For Each party As FIXParty In Parties
						AddTag(oSB, "448", party.PartyID, False)
						AddTag(oSB, "447", party.PartyIDSource, False)
						AddTag(oSB, "452", party.PartyRole, False)
					Next
				End If
				AddTag(oSB, "880", TrdMatchID, True)
				AddTag(oSB, "654", LegRefID, True)
				AddTag(oSB, "1193", SettlMethod, True)

				AddTag(oSB, "1028", ManualOrderIndicator, True)
				AddTag(oSB, "113", ReportToExch, True)
				AddTag(oSB, "9730", TradeLiquidityIndicator, True)
				AddTag(oSB, "527", SecondaryExecID, True)

				' This branch writes each allocation's price and account-ID source under 366 and
				' 661. The other allocation writers use the account under 79 instead.
				If Allocs.Count > 0 Then
					AddTag(oSB, "78", Allocs.Count, False) 'NoAllocs

					For Each alloc As FIXAlloc In Allocs
						AddTag(oSB, "366", alloc.AllocPrice, False)
						AddTag(oSB, "661", alloc.AllocAccIDSource, False)
					Next
				End If
				AddTag(oSB, "25021", IndicativeType, True)
				AddTag(oSB, "25023", InvitationRef, True)
				AddTag(oSB, "2524", TradeReportingIndicator, True)
				AddTag(oSB, "7111", AlgorithmName, True)
				AddTag(oSB, "7112", RemoteAlgorithmName, True)
				AddTag(oSB, "7113", StartTime, True)
				AddTag(oSB, "7116", SORIndicator, True)
				AddTag(oSB, "7117", LiquiditySource, True)
				AddTag(oSB, "7132", MinimumDisplayQuantity, True)

				' Order attributes go out as 2594/2595 pairs after the 2593 count. The same block
				' appears once more in another branch.
				If OrderAttributes.Count > 0 Then
					AddTag(oSB, "2593", OrderAttributes.Count, False)

					For Each orderAttr As FIXOrderAttribute In OrderAttributes
						AddTag(oSB, "2594", orderAttr.OrderAttributeType, False)
						AddTag(oSB, "2595", orderAttr.OrderAttributeValue, False)
					Next
				End If
				AddTag(oSB, "1032", OrderHandlingInstSource, True)

			' Branch that starts with TransactTime and a run of timestamp fields. It then writes
			' parties with a role qualifier, OrderOrigin under 1724, regulatory trade IDs with leg
			' references, legs with execution and leg IDs, the Sides group, and a top-level
			' nested-party group.
			Case FIXUtil.FixMessageVersion.EuronextOptiq

				AddTag(oSB, "60", TransactTime, True)

				AddTag(oSB, "21005", ClientMessageSendingTime, True)
				AddTag(oSB, "5979", OEGINFromMember, True)
				AddTag(oSB, "7764", OEGOUTToME, True)
				AddTag(oSB, "21002", BookINTime, True)
				AddTag(oSB, "21003", BookOUTTime, True)
				AddTag(oSB, "7765", OEGINFromME, True)

				AddTag(oSB, "11", ClOrdID, True)
				AddTag(oSB, "41", OrigClOrdID, True)
				AddTag(oSB, "48", SecurityID, False)
				AddTag(oSB, "22", SecurityIDSource, False)
				AddTag(oSB, "20020", EMM, True)
				AddTag(oSB, "37", OrderID, False)
				AddTag(oSB, "39", OrdStatus, False)
				AddTag(oSB, "21004", OrderPriority, True)
				AddTag(oSB, "20052", DarkExecutionInstruction, True)

				AddTag(oSB, "44", Price, True)
				AddTag(oSB, "38", OrderQty, True)
				AddTag(oSB, "31", LastPx, True)
				AddTag(oSB, "32", LastQty, True)
				AddTag(oSB, "151", LeavesQty, False)
				AddTag(oSB, "17", ExecID, False)
				AddTag(oSB, "21094", ParentExecID, True)
				AddTag(oSB, "21093", ParentSecurityID, True)
				AddTag(oSB, "150", ExecType, False)
				AddTag(oSB, "99", StopPx, True)
				AddTag(oSB, "20004", UndisclosedPrice, True)
				AddTag(oSB, "1138", DisplayQty, True)
				AddTag(oSB, "20005", UndisclosedIcebergType, True)
				AddTag(oSB, "20175", TriggeredStopTimeInForce, True)
				AddTag(oSB, "131", QuoteRedID, True)
				AddTag(oSB, "584", MassStatusReqID, True)
				AddTag(oSB, "378", ExecRestatementReason, True)
				AddTag(oSB, "21037", RFQAnswerIndicator, True)
				AddTag(oSB, "21038", RFQConfirmationIndicator, True)
				AddTag(oSB, "21800", ConditionalOrderFlag, True)
				AddTag(oSB, "21801", FRMARAMPLP, True)

				AddTag(oSB, "21807", ParentRegulatoryTradeID, True)

				' Parties here carry four tags each, adding the role qualifier 2376, which
				' ParseTag also routes to the active party. Unlike other branches, each party tag
				' is passed True.
				If Parties.Count > 0 Then
					AddTag(oSB, "453", Parties.Count, False) 'NoPartyIDs

					For Each party As FIXParty In Parties
						AddTag(oSB, "448", party.PartyID, True)
						AddTag(oSB, "447", party.PartyIDSource, True)
						AddTag(oSB, "452", party.PartyRole, True)
						AddTag(oSB, "2376", party.PartyRoleQualifier, True)
					Next
				End If

				' OrderOrigin is written under 1724 here, one of the three tags ParseTag maps to
				' that field.
				AddTag(oSB, "1724", OrderOrigin, True)

				If OrderAttributes.Count > 0 Then
					AddTag(oSB, "2593", OrderAttributes.Count, False)

					For Each orderAttr As FIXOrderAttribute In OrderAttributes
						AddTag(oSB, "2594", orderAttr.OrderAttributeType, False)
						AddTag(oSB, "2595", orderAttr.OrderAttributeValue, False)
					Next
				End If

				AddTag(oSB, "29", LastCapacity, True)
				AddTag(oSB, "110", MinQty, False)

				AddTag(oSB, "21013", AckPhase, True)
				AddTag(oSB, "21014", AckQualifiers, True)
				AddTag(oSB, "21010", TradeType, True)
				AddTag(oSB, "21023", ExecPhase, True)
				AddTag(oSB, "21080", TradeQualifier, True)
				AddTag(oSB, "375", ContraBroker, True)
				AddTag(oSB, "21019", OEPartitionID, True)
				AddTag(oSB, "21021", LogicalAccessID, True)
				AddTag(oSB, "21096", ESCBMembership, True)

				AddTag(oSB, "21802", EvaluatedPrice, True)
				AddTag(oSB, "21803", MessagePriceNotation, True)
				AddTag(oSB, "21805", FinalSecurityID, True)
				AddTag(oSB, "21806", FinalExecID, True)

				' This 1907 count is the only group count in the method passed True. Each entry
				' adds 2411 after the ID and its type.
				If RegulatoryTradeIDs.Count > 0 Then
					AddTag(oSB, "1907", RegulatoryTradeIDs.Count, True)

					For Each regTrade As FIXRegulatoryTradeID In RegulatoryTradeIDs
						AddTag(oSB, "1903", regTrade.RegulatoryTradeID, True)
						AddTag(oSB, "1906", regTrade.RegulatoryTradeIDType, True)
						AddTag(oSB, "2411", regTrade.RegulatoryLegRefID, True)
					Next
				End If

				' Each leg writes LegLastQty under 1418 and adds 1893 and 1788, which ParseTag
				' maps to LegExecID and LegID on the active leg.
				If TradeLegs.Count > 0 Then
					AddTag(oSB, "555", TradeLegs.Count, False) 'NoLegs

					For Each Leg As FIXTradeLeg In TradeLegs

						AddTag(oSB, "600", Leg.LegSymbol, False)
						AddTag(oSB, "602", Leg.LegSecurityID, True)
						AddTag(oSB, "603", Leg.LegSecurityIDSource, True)
						AddTag(oSB, "637", Leg.LegLastPx, True)
						AddTag(oSB, "1418", Leg.LegLastQty, True)
						AddTag(oSB, "624", Leg.LegSide, True)
						AddTag(oSB, "1893", Leg.LegExecID, True)
						AddTag(oSB, "1788", Leg.LegID, True)

					Next
				End If

				AddTag(oSB, "19", ExecRefID, True)
				AddTag(oSB, "432", ExpireDate, True)
				AddTag(oSB, "14", CumQty, True)
				AddTag(oSB, "336", TradingSessionID, True)
				AddTag(oSB, "40", OrdType, True)
				AddTag(oSB, "59", TimeInForce, True)
				' Sides entries carry nine tags. ParseTag sends 54, 58, 1, 577, 6399 and 7443 to
				' the active side only for this version; for other versions the same tags fill
				' top-level fields.
				If Sides.Count > 0 Then
					AddTag(oSB, "552", Sides.Count, False)
					For Each oSide As FIXSide In Sides
						AddTag(oSB, "54", oSide.Side, False)
						AddTag(oSB, "577", oSide.ClearingInstruction, False)
						AddTag(oSB, "58", oSide.Text, False)
						AddTag(oSB, "1", oSide.Account, False)
						AddTag(oSB, "6399", oSide.AccountCode, False)
						AddTag(oSB, "20021", oSide.LPRole, False)
						AddTag(oSB, "9941", oSide.TechnicalOrdType, False)
						AddTag(oSB, "7443", oSide.PostingAction, False)
						AddTag(oSB, "21804", oSide.LongClientID, False)
					Next
				End If

				' Top-level nested parties use 538 for the role and add 2384, unlike the 535 role
				' used inside legs by another branch.
				If NestedParties.Count > 0 Then
					AddTag(oSB, "539", NestedParties.Count, False)
					For Each nestedParty As FIXParty In NestedParties
						AddTag(oSB, "524", nestedParty.PartyID, False)
						AddTag(oSB, "525", nestedParty.PartyIDSource, False)
						AddTag(oSB, "538", nestedParty.PartyRole, False)
						AddTag(oSB, "2384", nestedParty.PartyRoleQualifier, False)
					Next
				End If

				AddTag(oSB, "126", ExpireTime, True)
				AddTag(oSB, "21015", STPAggressorIndicator, True)
				' The self-match ID goes out under 2362 in this branch, the third of its three tag
				' numbers.
				AddTag(oSB, "2362", SelfMatchPreventionID, True)
				AddTag(oSB, "21016", DisclosedQtyRandIndicator, True)
				AddTag(oSB, "21018", CancelOnDisconnectIndicator, True)
				AddTag(oSB, "1094", PegPriceType, True)
				AddTag(oSB, "211", PegOffsetValue, True)

				AddTag(oSB, "9955", ErrorCode, True)
				AddTag(oSB, "9962", CollarRejType, True)

				AddTag(oSB, "21001", BreachedCollarPrice, True)
				AddTag(oSB, "21085", LISTransactionID, True)
				AddTag(oSB, "21807", KillReason, True)

			' Branch that writes Account and ClOrdID first, then the party group, then the order
			' and instrument fields. It ends with the contingency and trigger fields 1385 and
			' 10100 to 10105, followed by ExecutionInformation, MassStatusReqID and PresentValue.
			Case FIXUtil.FixMessageVersion.T4

				AddTag(oSB, "1", Account, False)
				AddTag(oSB, "6", AvgPx, True)
				AddTag(oSB, "11", ClOrdID, False)
				AddTag(oSB, "198", SecondaryOrderID, True)
				AddTag(oSB, "41", OrigClOrdID, True)
				AddTag(oSB, "526", SecondaryClOrdID, True)

				If Parties.Count > 0 Then
					AddTag(oSB, "453", Parties.Count, False)

					For Each party As FIXParty In Parties
						AddTag(oSB, "448", party.PartyID, False)
						AddTag(oSB, "447", party.PartyIDSource, False)
						AddTag(oSB, "452", party.PartyRole, False)
					Next
				End If

				AddTag(oSB, "66", ListID, True)
				AddTag(oSB, "17", ExecID, False)
				AddTag(oSB, "150", ExecType, False)
				AddTag(oSB, "19", ExecRefID, True)
				AddTag(oSB, "20", ExecTransType, True)
				AddTag(oSB, "37", OrderID, True)
				AddTag(oSB, "39", OrdStatus, False)
				AddTag(oSB, "48", SecurityID, False)
				AddTag(oSB, "55", Symbol, False)
				AddTag(oSB, "207", SecurityExchange, False)
				AddTag(oSB, "201", PutOrCall, True)
				AddTag(oSB, "202", StrikePrice, True)
				AddTag(oSB, "200", MaturityMonthYear, True)
				AddTag(oSB, "59", TimeInForce, False)
				AddTag(oSB, "432", ExpireDate, True)
				AddTag(oSB, "107", SecurityDesc, True)
				AddTag(oSB, "54", Side, False)
				AddTag(oSB, "167", SecurityType, False)
				AddTag(oSB, "38", OrderQty, False)
				AddTag(oSB, "110", MinQty, True)
				AddTag(oSB, "210", MaxShow, True)
				AddTag(oSB, "40", OrdType, True)
				AddTag(oSB, "44", Price, True)
				AddTag(oSB, "99", StopPx, True)
				AddTag(oSB, "31", LastPx, True)
				AddTag(oSB, "32", LastQty, True)
				AddTag(oSB, "14", CumQty, True)
				AddTag(oSB, "151", LeavesQty, True)
				AddTag(oSB, "58", Text, True)
				AddTag(oSB, "912", LastRptRequested, True)
				AddTag(oSB, "60", TransactTime, True)
				AddTag(oSB, "21", HandlInst, True)
				AddTag(oSB, "204", CustomerOrFirm, True)
				AddTag(oSB, "442", MultiLegReportingType, True)
				AddTag(oSB, "75", TradeDate, True)
				AddTag(oSB, "103", OrdRejReason, True)
				AddTag(oSB, "337", ContraTrader, True)
				AddTag(oSB, "375", ContraBroker, True)
				AddTag(oSB, "527", SecondaryExecID, True)
				AddTag(oSB, "393", TotalNumSecurites, True)
				AddTag(oSB, "1028", ManualOrderIndicator, True)
				AddTag(oSB, "76", ExecBroker, True)
				AddTag(oSB, "1031", CustOrderHandlingInst, True)
				AddTag(oSB, "378", ExecRestatementReason, True)
				AddTag(oSB, "1385", ContingencyType, True)
				AddTag(oSB, "10100", TrailingDelta, True)
				AddTag(oSB, "10101", TriggerPrice, True)
				AddTag(oSB, "10102", ActivationType, True)
				AddTag(oSB, "10103", ActivationValue, True)
				AddTag(oSB, "10104", TriggerStop, True)
				AddTag(oSB, "10105", TriggerStopTrail, True)
				AddTag(oSB, "9433", ExecutionInformation, True)
				AddTag(oSB, "584", MassStatusReqID, True)
				AddTag(oSB, "25002", PresentValue, True)

			' Branch that writes its scalar fields in ascending tag order from 1 up to 31037. It
			' then writes a leg group with LegLastQty under 687, allocations as 79/209 pairs and
			' parties, and ends with UnsolicitedIndicator under 325.
			Case FIXUtil.FixMessageVersion.QST
				AddTag(oSB, "1", Account, False)
				AddTag(oSB, "6", AvgPx, True)
				AddTag(oSB, "11", ClOrdID, True)
				AddTag(oSB, "14", CumQty, False)
				AddTag(oSB, "15", Currency, True)
				AddTag(oSB, "17", ExecID, False)
				AddTag(oSB, "18", ExecInst, True)
				AddTag(oSB, "19", ExecRefID, True)
				AddTag(oSB, "31", LastPx, True)
				AddTag(oSB, "32", LastQty, True)
				AddTag(oSB, "37", OrderID, False)
				AddTag(oSB, "38", OrderQty, False)
				AddTag(oSB, "39", OrdStatus, False)
				AddTag(oSB, "40", OrdType, True)
				AddTag(oSB, "41", OrigClOrdID, True)
				AddTag(oSB, "44", Price, True)
				AddTag(oSB, "54", Side, False)
				AddTag(oSB, "55", Symbol, False)
				AddTag(oSB, "58", Text, True)
				AddTag(oSB, "59", TimeInForce, True)
				AddTag(oSB, "60", TransactTime, False)
				AddTag(oSB, "75", TradeDate, True)
				AddTag(oSB, "99", StopPx, True)
				AddTag(oSB, "103", OrdRejReason, True)
				AddTag(oSB, "110", MinQty, True)
				AddTag(oSB, "150", ExecType, False)
				AddTag(oSB, "151", LeavesQty, True)
				AddTag(oSB, "198", SecondaryOrderID, True)
				AddTag(oSB, "210", MaxShow, True)
				AddTag(oSB, "378", ExecRestatementReason, True)
				AddTag(oSB, "432", ExpireDate, True)
				AddTag(oSB, "442", MultiLegReportingType, True)
				AddTag(oSB, "636", WorkingIndicator, True)
				AddTag(oSB, "1028", ManualOrderIndicator, True)
				AddTag(oSB, "30011", ReplacedByOrder, True)
				AddTag(oSB, "30012", ReplacedOrder, True)
				AddTag(oSB, "31037", OrderChainID, False)

				' Legs are written only when present, each entry giving 600, 624, 637, 687, 1893
				' with every tag passed False.
				If TradeLegs.Count > 0 Then
					AddTag(oSB, "555", TradeLegs.Count, False) 'NoLegs

					For Each Leg As FIXTradeLeg In TradeLegs

						AddTag(oSB, "600", Leg.LegSymbol, False)
						AddTag(oSB, "624", Leg.LegSide, False)
						AddTag(oSB, "637", Leg.LegLastPx, False)
						AddTag(oSB, "687", Leg.LegLastQty, False)
						AddTag(oSB, "1893", Leg.LegExecID, False)
					Next
				End If

				AddTag(oSB, "912", LastRptRequested, True)
				AddTag(oSB, "1028", ManualOrderIndicator, True)
				AddTag(oSB, "30028", OrderPlacementTime, True)
				AddTag(oSB, "5149", Memo, True)

				' Each allocation here adds AllocHandlInst under 209 after the account under 79.
				If Allocs.Count > 0 Then
					AddTag(oSB, "78", Allocs.Count, False) 'NoAllocs

					For Each alloc As FIXAlloc In Allocs
						AddTag(oSB, "79", alloc.AllocAccount, False)
						AddTag(oSB, "209", alloc.AllocHandlInst, False)
					Next
				End If

				If Parties.Count > 0 Then
					AddTag(oSB, "453", Parties.Count, False) 'NoPartyIDs

					For Each party As FIXParty In Parties
						AddTag(oSB, "448", party.PartyID, False)
						AddTag(oSB, "447", party.PartyIDSource, False)
						AddTag(oSB, "452", party.PartyRole, False)
					Next
				End If

				AddTag(oSB, "325", UnsolicitedIndicator, True)

			' Branch written in ascending tag order from Account to TradeLiquidityIndicator, with
			' no repeating groups. Self-match prevention goes out as 7928 without an instruction
			' tag.
			Case FIXUtil.FixMessageVersion.MIAX

				AddTag(oSB, "1", Account, True)
				AddTag(oSB, "11", ClOrdID, False)
				AddTag(oSB, "14", CumQty, False)
				AddTag(oSB, "17", ExecID, False)
				AddTag(oSB, "20", ExecTransType, False)
				AddTag(oSB, "31", LastPx, True)
				AddTag(oSB, "32", LastQty, True)
				AddTag(oSB, "37", OrderID, False)
				AddTag(oSB, "38", OrderQty, True)
				AddTag(oSB, "39", OrdStatus, False)
				AddTag(oSB, "40", OrdType, True)
				AddTag(oSB, "41", OrigClOrdID, True)
				AddTag(oSB, "44", Price, True)
				AddTag(oSB, "54", Side, False)
				AddTag(oSB, "55", Symbol, False)
				AddTag(oSB, "58", Text, True)
				AddTag(oSB, "59", TimeInForce, True)
				AddTag(oSB, "60", TransactTime, False)
				AddTag(oSB, "75", TradeDate, True)
				AddTag(oSB, "77", OpenClose, True)
				AddTag(oSB, "99", StopPx, True)
				AddTag(oSB, "103", OrdRejReason, True)
				AddTag(oSB, "110", MinQty, True)
				AddTag(oSB, "150", ExecType, False)
				AddTag(oSB, "151", LeavesQty, False)
				AddTag(oSB, "204", CustomerOrFirm, False)
				AddTag(oSB, "378", ExecRestatementReason, True)
				AddTag(oSB, "393", TotalNumSecurites, True)
				AddTag(oSB, "432", ExpireDate, True)
				AddTag(oSB, "442", MultiLegReportingType, True)
				AddTag(oSB, "1003", TradeID, True)
				AddTag(oSB, "1004", ComplexTradeID, True)
				AddTag(oSB, "1028", ManualOrderIndicator, False)
				AddTag(oSB, "1031", CustOrderHandlingInst, False)
				AddTag(oSB, "1598", ClearingTradePriceType, True)
				AddTag(oSB, "7699", PurgeGroup, True)
				AddTag(oSB, "7928", SelfMatchPreventionID, True)
				AddTag(oSB, "9478", TradingCollarDollarValue, True)
				AddTag(oSB, "9687", OrigSession, True)
				AddTag(oSB, "9688", OrigCompID, True)
				AddTag(oSB, "9702", CTICode, True)
				AddTag(oSB, "9730", TradeLiquidityIndicator, True)
		End Select

		' Encoding.ASCII turns any character outside 7-bit ASCII into a question mark, so a Text
		' value such as café leaves as caf?. The byte count therefore equals the string length.
		Return System.Text.Encoding.ASCII.GetBytes(oSB.ToString)
	End Function


	''' <summary>
	''' Maps one incoming tag to a field and reports whether the tag was recognized. Every case
	''' except Case Else reaches the line that sets the result True, including the empty ones, so a
	''' known tag is acknowledged even when its value is discarded. A repeated scalar tag overwrites
	''' the earlier value, and many fields are reachable from more than one tag, so the last such
	''' tag in the message wins.
	''' </summary>
	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		Dim blnReturn As Boolean

		' The base gets first claim on the tag. If it reports the tag as handled, nothing here
		' runs, so a case for a tag the base already consumes has no effect.
		If MyBase.ParseTag(piTag, psValue) Then
			blnReturn = True
		Else
			Select Case piTag
				' For the version that writes a Sides group, tag 1 belongs to the active side
				' entry; for any other version it is the top-level Account. The same switch is
				' applied to 54, 58, 577, 6399 and 7443, so a new side-level tag must follow this
				' pattern or its value lands in the top-level field.
				Case 1
					If MessageVersion = FIXUtil.FixMessageVersion.EuronextOptiq Then
						Sides.GetActive(piTag).Account = psValue
					Else
						Account = psValue
					End If
				Case 6
					AvgPx = psValue
				Case 11
					ClOrdID = psValue
				Case 14
					CumQty = psValue
				Case 17
					ExecID = psValue
				Case 19
					ExecRefID = psValue
				Case 20
					ExecTransType = psValue
				Case 31
					LastPx = psValue
				Case 32
					LastQty = psValue
				Case 37
					OrderID = psValue
				Case 38
					OrderQty = psValue
				Case 39
					OrdStatus = psValue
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
					If MessageVersion = FIXUtil.FixMessageVersion.EuronextOptiq Then
						Sides.GetActive(piTag).Side = psValue
					Else
						Side = psValue
					End If
				Case 55
					Symbol = psValue
				Case 461
					CFICode = psValue
				' Instrument-leg tags go to the entry GetActive returns for the tag; which entry
				' that is, and whether a new one is started, is decided inside GroupList. Tag 541
				' always lands in an instrument leg, so parsing never sets the top-level
				' MaturityDate field.
				Case 10004
					InstrumentLegs.GetActive(piTag).PromptType = psValue
				Case 10000
					InstrumentLegs.GetActive(piTag).MaturityRollingPrompt = psValue
				Case 541
					InstrumentLegs.GetActive(piTag).MaturityDate = psValue
				Case 10001
					InstrumentLegs.GetActive(piTag).MaturityAveragePrompt = psValue
				Case 58
					If MessageVersion = FIXUtil.FixMessageVersion.EuronextOptiq Then
						Sides.GetActive(piTag).Text = psValue
					Else
						Text = psValue
					End If
				Case 59
					TimeInForce = psValue
				Case 18
					ExecInst = psValue
				Case 60
					TransactTime = psValue
				Case 75
					TradeDate = psValue
				Case 99
					StopPx = psValue
				Case 102
					CxlRejReason = psValue
				Case 103
					OrdRejReason = psValue
				Case 107
					SecurityDesc = psValue
				Case 110
					MinQty = psValue
				Case 150
					ExecType = psValue
				Case 37711
					MDTradeEntryID = psValue
				Case 151
					LeavesQty = psValue
				Case 167
					SecurityType = psValue
				Case 210
					MaxShow = psValue
				Case 285
					DeleteReason = psValue
				Case 432
					ExpireDate = psValue
				Case 9717
					CorrelationClOrdID = psValue 'LSE
				Case 9478
					TradingCollarDollarValue = psValue 'LSE Phase 2
				Case 7699
					PurgeGroup = psValue
				Case 109
					ClientId = psValue
				Case 9139
					OriginatorUserId = psValue
				Case 9175
					OrderState = psValue
				Case 442
					MultiLegReportingType = psValue
				Case 439
					ClearingFirm = psValue
				Case 440
					ClearingAccount = psValue
				Case 527
					SecondaryExecID = psValue
				Case 1057
					AggressorIndicator = psValue
				Case 393
					TotalNumSecurites = psValue
				' Allocation tags 79, 366 and 661 go to the active allocation. The 78 count itself
				' is not stored, as the count case near the end shows.
				Case 79
					Allocs.GetActive(piTag).AllocAccount = psValue
				Case 366
					Allocs.GetActive(piTag).AllocPrice = psValue
				Case 661
					Allocs.GetActive(piTag).AllocAccIDSource = psValue
				Case 76
					ExecBroker = psValue
				' Trade-leg tags go to the active leg. LegLastQty is reachable from 687, 1418 and
				' 10003, matching the three tags the branches of BuildMessageBytes use for it, so
				' whichever of them arrives last sets the active leg's quantity.
				Case 600
					TradeLegs.GetActive(piTag).LegSymbol = psValue
				Case 602
					TradeLegs.GetActive(piTag).LegSecurityID = psValue
				Case 603
					TradeLegs.GetActive(piTag).LegSecurityIDSource = psValue
				Case 607
					TradeLegs.GetActive(piTag).LegProduct = psValue
				Case 608
					TradeLegs.GetActive(piTag).LegCFICode = psValue
				Case 609
					TradeLegs.GetActive(piTag).LegSecurityType = psValue
				Case 610
					TradeLegs.GetActive(piTag).LegMaturityMonthYear = psValue
				Case 611
					TradeLegs.GetActive(piTag).LegMaturityDate = psValue
				Case 612
					TradeLegs.GetActive(piTag).LegStrikePrice = psValue
				Case 613
					TradeLegs.GetActive(piTag).LegOptAttribute = psValue
				Case 614
					TradeLegs.GetActive(piTag).LegContractMultiplier = psValue
				Case 620
					TradeLegs.GetActive(piTag).LegSecurityDesc = psValue
				Case 623
					TradeLegs.GetActive(piTag).LegRatioQty = psValue
				Case 624
					TradeLegs.GetActive(piTag).LegSide = psValue
				Case 637
					TradeLegs.GetActive(piTag).LegLastPx = psValue
				Case 654
					TradeLegs.GetActive(piTag).LegRefID = psValue
				Case 687
					TradeLegs.GetActive(piTag).LegLastQty = psValue
				Case 1418
					TradeLegs.GetActive(piTag).LegLastQty = psValue
				Case 10002
					TradeLegs.GetActive(piTag).LegMaturityRollingPrompt = psValue
				Case 10003
					TradeLegs.GetActive(piTag).LegLastQty = psValue
				Case 10055
					TradeLegs.GetActive(piTag).LegAbbreviatedPrice = psValue
				Case 10005
					TradeLegs.GetActive(piTag).LegPromptType = psValue
				Case 564
					TradeLegs.GetActive(piTag).LegPositionEffect = psValue
				Case 565
					TradeLegs.GetActive(piTag).LegCoveredOrUncovered = psValue
				Case 566
					TradeLegs.GetActive(piTag).LegPrice = psValue
				' Tags 524, 525 and 535 go two GetActive levels deep, into the nested parties of
				' the active trade leg. Tags 538 and 2384 further down go to the top-level
				' NestedParties list instead.
				Case 524
					TradeLegs.GetActive(piTag).NestedPartyIDs.GetActive(piTag).PartyID = psValue
				Case 525
					TradeLegs.GetActive(piTag).NestedPartyIDs.GetActive(piTag).PartyIDSource = psValue
				Case 535
					TradeLegs.GetActive(piTag).NestedPartyIDs.GetActive(piTag).PartyRole = psValue
				Case 669
					LastParPx = psValue
				Case 1893
					TradeLegs.GetActive(piTag).LegExecID = psValue
				Case 1788
					TradeLegs.GetActive(piTag).LegID = psValue
				'temporary fields until appropriate tags are found
				Case 21050
					VariancePrice = psValue
				Case 21051
					VarianceSize = psValue
				Case 21098
					TradeThroughAlertTypes = psValue
				'end temporary fields
				Case 25010
					TradeLegs.GetActive(piTag).NoFillsIndex = psValue
				Case 10012
					TraderId = psValue
				Case 9120
					LiquidityIndicator = psValue
				' Party tags 448, 447 and 452 go to the active party for every version. Tag 2376
				' further down adds the qualifier to the same entry.
				Case 448
					Parties.GetActive(piTag).PartyID = psValue
				Case 447
					Parties.GetActive(piTag).PartyIDSource = psValue
				Case 452
					Parties.GetActive(piTag).PartyRole = psValue
				Case 198
					SecondaryOrderID = psValue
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
				Case 206
					OptAttribute = psValue
				Case 231
					ContractMultiplier = psValue
				Case 207
					SecurityExchange = psValue
				Case 388
					DiscretionInst = psValue
				Case 389
					DiscretionOffset = psValue
				Case 47
					Rule80A = psValue
				Case 204
					CustomerOrFirm = psValue
				Case 30
					LastMkt = psValue
				Case 336
					TradingSessionID = psValue
				Case 424
					DayOrderQty = psValue
				Case 425
					DayCumQty = psValue
				Case 426
					DayAvgPx = psValue
				Case 21
					HandlInst = psValue
				Case 77
					OpenClose = psValue
				Case 6699
					ApplicationQueueDepth = psValue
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
				Case 9368
					LastBustShares = psValue
				Case 84
					CxlQty = psValue
				Case 9369
					PriceProtectionScope = psValue
				Case 9730
					TradeLiquidityIndicator = psValue
				Case 9433
					ExecutionInformation = psValue
				Case 378
					ExecRestatementReason = psValue
				Case 382
					NoContraBrokers = psValue
				Case 375
					ContraBroker = psValue
				Case 337
					ContraTrader = psValue
				Case 437
					ContraTradeQty = psValue
				Case 438
					ContraTradeTime = psValue
				' 5213 and 9465 both fill OrderOrigin, and so does 1724 further down.
				' BuildMessageBytes writes the field back under whichever of these tags the branch
				' uses.
				Case 5213
					OrderOrigin = psValue
				Case 548
					CrossID = psValue
				Case 1003
					TradeID = psValue
				Case 1004
					ComplexTradeID = psValue
				Case 583
					ClOrdLinkID = psValue
				Case 423
					PriceType = psValue
				Case 5555
					ReturnCode = psValue
				Case 8011
					QtyDelta = psValue
				Case 549
					CrossType = psValue
				Case 912
					LastRptRequested = psValue
				Case 526
					SecondaryClOrdID = psValue
				Case 5883
					PackageID = psValue
				Case 5837
					RiskID = psValue
				Case 8002
					MatchingCode = psValue
				Case 579
					TradeInputDevice = psValue
				Case 6397
					OtherParty = psValue
				Case 528
					OrderCapacity = psValue
				Case 578
					TradeInputSource = psValue
				' Outside the Sides version, each 577 is appended rather than assigned, so
				' repeated instructions accumulate in ClearingInstructions in arrival order.
				' Within that version, a 577 overwrites the single ClearingInstruction of the
				' active side.
				Case 577
					If MessageVersion = FIXUtil.FixMessageVersion.EuronextOptiq Then
						Sides.GetActive(piTag).ClearingInstruction = psValue
					Else
						ClearingInstructions.Add(psValue)
					End If
				Case 6399
					If MessageVersion = FIXUtil.FixMessageVersion.EuronextOptiq Then
						Sides.GetActive(piTag).AccountCode = psValue
					Else
						AccountCode = psValue
					End If
				Case 582
					CustOrderCapacity = psValue
				Case 5789
					ClientInfo = psValue

				Case 7443
					If MessageVersion = FIXUtil.FixMessageVersion.EuronextOptiq Then
						Sides.GetActive(piTag).PostingAction = psValue
					Else
						PostingAction = psValue
					End If
				Case 7489
					OtherLegSecurityIDSource = psValue
				Case 7773
					OtherLegSecurityID = psValue
				Case 7774
					OtherLegReferenceNo = psValue
				Case 7775
					OtherLegLastPx = psValue

				Case 584
					MassStatusReqID = psValue
				Case 5003
					PostOrderIndicator = psValue
				Case 1028
					ManualOrderIndicator = psValue
				Case 581
					AccountType = psValue
				Case 126
					ExpireTime = psValue
				Case 9121
					MemoField = psValue
				Case 5149
					Memo = psValue
				Case 10022
					SelectTradeID = psValue
				Case 111
					MaxFloor = psValue
				Case 841
					DiscretionMoveType = psValue

				Case 842
					DiscretionOffsetType = psValue
				Case 797
					CopyMessageIndicator = psValue
				Case 277
					TradeCondition = psValue
				Case 1031
					CustOrderHandlingInst = psValue
				Case 21009
					TrdRegTSEntryTime = psValue
				Case 21008
					TrdRegTSTimePriority = psValue
				Case 1227
					ProductComplex = psValue
				Case 1300
					MarketSegmentID = psValue
				Case 1823
					Triggered = psValue
				Case 20036
					PartyIDEnteringTrader = psValue
				Case 20007
					PartyIDEnteringFirm = psValue
				Case 20059
					PartyIDExecutingUnit = psValue
				Case 20055
					PartyIDSessionID = psValue
				Case 20012
					PartyIDExecutingTrader = psValue
				Case 625
					TradingSessionSubID = psValue
				Case 28703
					ApplSeqIndicator = psValue
				Case 20096
					PartyIDTakeUpTradingFirm = psValue
				Case 20013
					PartyIDOrderOriginationFirm = psValue
				Case 20032
					PartyIDBeneficiary = psValue
				Case 25015
					RegulatoryText = psValue
				Case 25007
					FreeText1 = psValue
				Case 25008
					FreeText2 = psValue
				Case 25009
					FreeText3 = psValue
				' Fill tags go to the active fill. 28708 and 1443 are read here, but only the XML
				' output carries them.
				Case 1364
					Fills.GetActive(piTag).FillPx = psValue
				Case 1365
					Fills.GetActive(piTag).FillQty = psValue
				Case 28708
					Fills.GetActive(piTag).FillMatchID = psValue
				Case 1363
					Fills.GetActive(piTag).FillExecID = psValue
				Case 1443
					Fills.GetActive(piTag).FillLiquidityInd = psValue
				Case 1622
					Fills.GetActive(piTag).FillYieldType = psValue
				' 28715 is the only tag that touches the Legs list, setting LegAccount on the
				' active entry. LegPositionEffect, which the XML writes for these entries, has no
				' tag mapped here, because 564 goes to TradeLegs.
				Case 28715
					Legs.GetActive(piTag).LegAccount = psValue
				Case 1385
					ContingencyType = psValue
				Case 10100
					TrailingDelta = psValue
				Case 10101
					TriggerPrice = psValue
				Case 10102
					ActivationType = psValue
				Case 10103
					ActivationValue = psValue
				Case 10104
					TriggerStop = psValue
				Case 10105
					TriggerStopTrail = psValue
				Case 66
					ListID = psValue
				Case 1903
					RegulatoryTradeIDs.GetActive(piTag).RegulatoryTradeID = psValue
				Case 1906
					RegulatoryTradeIDs.GetActive(piTag).RegulatoryTradeIDType = psValue
				Case 2411
					RegulatoryTradeIDs.GetActive(piTag).RegulatoryLegRefID = psValue
				' Three tag numbers share one field, so a message carrying both 7928 and 9821
				' keeps only the later value.
				Case 2362, 7928, 9821
					SelfMatchPreventionID = psValue

				Case 8000, 9822
					SelfMatchPreventionInstruction = psValue
				Case 1091
					PreTradeAnonymity = psValue
				Case 9028
					SequenceWithinMillis = psValue
				Case 9029
					NoLegExecutions = psValue
				Case 9405
					CrossExecutionType = psValue
				Case 9520
					DeliveryStartDate = psValue
				Case 9521
					DeliveryEndDate = psValue
				Case 9124
					DealAdjustIndicator = psValue
				Case 9123
					TransactDetails = psValue
				Case 9058
					ExchangeRejectCode = psValue
				Case 9060
					AcceptanceTime = psValue
				Case 5017
					ExecutionReportID = psValue
				Case 5014
					BustQty = psValue
				Case 810
					UnderlyingPx = psValue
				Case 811
					OptionDelta = psValue
				Case 1188
					Volatility = psValue
				Case 1189
					ExpirationTimeValue = psValue
				Case 1190
					RiskFreeRate = psValue
				Case 9527
					LinkExecID = psValue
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
				Case 8013
					WaiverIndicator = psValue
				Case 20051
					ClientIDCode = psValue
				' 20128 and 20053 are further tags for ExecutionDecision and InvestmentDecision.
				' Together with 10049, 10048, 9705 and 9704, the last of these tags in the message
				' decides each value.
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
				Case 20124
					WaiverIndicator = psValue
				Case 20126
					CommodityDerivIndicator = psValue
				Case 21052
					SSTISystem = psValue
				Case 21053
					ESCBMembership = psValue
				Case 21054
					PackageIndicator = psValue
				Case 21055
					PassiveOrder = psValue
				Case 828
					TrdType = psValue
				Case 9882
					FeeCode = psValue
				Case 9617
					ModifySequence = psValue
				Case 9687
					OrigSession = psValue
				Case 9688
					OrigCompID = psValue
				Case 9689
					OrigSubID = psValue
				Case 7695
					MassCancelID = psValue
				Case 7696
					CancelledOrderCount = psValue
				Case 9702
					CTICode = psValue
				Case 25004
					OperatorId = psValue
				Case 63
					SettlmntTyp = psValue
				Case 64
					FutSettDate = psValue
				Case 65
					SymbolSfx = psValue
				Case 460
					Product = psValue
				Case 225
					IssueDate = psValue
				Case 228
					Factor = psValue
				Case 470
					CountryOfIssue = psValue
				Case 106
					Issuer = psValue
				Case 873
					DatedDate = psValue
				Case 223
					CouponRate = psValue
				Case 152
					CashOrderQty = psValue
				' One 211 value sets both fields: 211=5 leaves PegDifference and PegOffsetValue
				' both at 5. Whichever branch writes 211, from either field, therefore echoes the
				' parsed offset.
				Case 211
					PegDifference = psValue
					PegOffsetValue = psValue
				Case 15
					Currency = psValue
				Case 376
					ComplianceID = psValue
				Case 168
					EffectiveTime = psValue
				Case 194
					LastSpotRate = psValue
				Case 195
					LastForwardPoints = psValue
				Case 29
					LastCapacity = psValue
				Case 113
					ReportToExch = psValue
				Case 218
					Spread = psValue
				Case 662
					BenchmarkPrice = psValue
				Case 663
					BenchmarkPriceType = psValue
				Case 699
					BenchmarkSecurityID = psValue
				Case 761
					BenchmarkSecurityIDSource = psValue
				Case 235
					YieldType = psValue
				Case 236
					Yield = psValue
				Case 381
					GrossTradeAmt = psValue
				Case 157
					NumDaysInterest = psValue
				Case 159
					AccruedInterestAmt = psValue
				Case 5925
					IndexRatio = psValue
				Case 118
					NetMoney = psValue
				Case 119
					SettlCurrAmt = psValue
				Case 120
					SettlementCurrency = psValue
				Case 155
					SettlCurrFxRate = psValue
				Case 156
					SettlCurrFxRateCalc = psValue
				Case 192
					OrderQty2 = psValue
				Case 203
					CoveredOrUncovered = psValue
				Case 1029
					CustDirectedOrder = psValue
				Case 1193
					SettlMethod = psValue
				Case 455
					SecurityAltIDs.GetActive(piTag).SecurityAltID = psValue
				Case 456
					SecurityAltIDs.GetActive(piTag).SecurityAltIDSource = psValue
				Case 2431
					ExecTypeReason = psValue
				Case 880
					TrdMatchID = psValue
				Case 1869
					ValueChecks.GetActive(piTag).ValueCheckType = psValue
				Case 1870
					ValueChecks.GetActive(piTag).ValueCheckAction = psValue
				Case 836
					PegOffsetType = psValue
				Case 840
					PegScope = psValue
				Case 1822
					MinQtyMethod = psValue
				Case 1090
					MaxPriceLevels = psValue
				' 30555 is accepted and discarded. The empty case still reaches the result True,
				' so the tag is reported as handled although no field keeps its value.
				Case 30555
				Case 851
					LastLiquidityInd = psValue
				Case 25002
					PresentValue = psValue
				Case 25021
					IndicativeType = psValue
				Case 25023
					InvitationRef = psValue
				Case 7111
					AlgorithmName = psValue
				Case 7112
					RemoteAlgorithmName = psValue
				Case 7113
					StartTime = psValue
				Case 7116
					SORIndicator = psValue
				Case 7117
					LiquiditySource = psValue
				Case 7132
					MinimumDisplayQuantity = psValue
				Case 2594
					OrderAttributes.GetActive(piTag).OrderAttributeType = psValue
				Case 2595
					OrderAttributes.GetActive(piTag).OrderAttributeValue = psValue
				Case 2524
					TradeReportingIndicator = psValue
				Case 9018
					NumOfLots = psValue
				Case 9700
					DirectElectronicAccess = psValue
				Case 9701
					TradingCapacity = psValue
				' 9703 depends on the version. For the version tested here it is
				' CommodityDerivIndicator, otherwise OriginalSecondaryExecID, matching the two
				' branches of BuildMessageBytes that write 9703 from those fields.
				Case 9703
					If MessageVersion = FIXUtil.FixMessageVersion.ICE Then
						CommodityDerivIndicator = psValue
					Else
						OriginalSecondaryExecID = psValue
					End If
				Case 9704
					InvestmentDecision = psValue
				Case 9705
					ExecutionDecision = psValue
				Case 9706
					ClientIDCode = psValue
				Case 9707
					MiFIDID = psValue
				Case 819
					AvgPXIndicator = psValue
				Case 1731
					AvgPxGroupID = psValue
				Case 1598
					ClearingTradePriceType = psValue
				Case 21005
					ClientMessageSendingTime = psValue
				Case 5979
					OEGINFromMember = psValue
				Case 7764
					OEGOUTToME = psValue
				Case 21002
					BookINTime = psValue
				Case 21003
					BookOUTTime = psValue
				Case 7765
					OEGINFromME = psValue
				Case 20020
					EMM = psValue
				Case 21004
					OrderPriority = psValue
				Case 20052
					DarkExecutionInstruction = psValue
				Case 21094
					ParentExecID = psValue
				Case 21093
					ParentSecurityID = psValue
				Case 20004
					UndisclosedPrice = psValue
				Case 1138
					DisplayQty = psValue
				Case 20005
					UndisclosedIcebergType = psValue
				Case 20175
					TriggeredStopTimeInForce = psValue
				Case 131
					QuoteRedID = psValue
				Case 21037
					RFQAnswerIndicator = psValue
				Case 21038
					RFQConfirmationIndicator = psValue
				Case 21800
					ConditionalOrderFlag = psValue
				Case 21801
					FRMARAMPLP = psValue
				Case 21013
					AckPhase = psValue
				Case 21014
					AckQualifiers = psValue
				Case 21010
					TradeType = psValue
				Case 21023
					ExecPhase = psValue
				Case 21080
					TradeQualifier = psValue
				Case 21019
					OEPartitionID = psValue
				Case 21021
					LogicalAccessID = psValue
				Case 21807
					ParentRegulatoryTradeID = psValue
				' 20021, 9941 and 21804 go to the active side for every version, unlike the side
				' tags above that check the version first.
				Case 20021
					Sides.GetActive(piTag).LPRole = psValue
				Case 9941
					Sides.GetActive(piTag).TechnicalOrdType = psValue
				Case 21804
					Sides.GetActive(piTag).LongClientID = psValue
				Case 2376
					Parties.GetActive(piTag).PartyRoleQualifier = psValue
				Case 1724
					OrderOrigin = psValue
				Case 21096
					ESCBMembership = psValue
				' 538 and 2384 fill the top-level NestedParties list, while 524 and 525 earlier
				' always go to the nested parties of the active trade leg.
				Case 538
					NestedParties.GetActive(piTag).PartyRole = psValue
				Case 2384
					NestedParties.GetActive(piTag).PartyRoleQualifier = psValue
				Case 21015
					STPAggressorIndicator = psValue
				Case 21016
					DisclosedQtyRandIndicator = psValue
				Case 21018
					CancelOnDisconnectIndicator = psValue
				Case 1094
					PegPriceType = psValue
				Case 9955
					ErrorCode = psValue
				Case 9962
					CollarRejType = psValue
				Case 21001
					BreachedCollarPrice = psValue
				Case 21085
					LISTransactionID = psValue
				Case 21802
					EvaluatedPrice = psValue
				Case 21803
					MessagePriceNotation = psValue
				Case 21805
					FinalSecurityID = psValue
				Case 21806
					FinalExecID = psValue
				Case 1032
					OrderHandlingInstSource = psValue
				Case 636
					WorkingIndicator = psValue
				Case 30011
					ReplacedByOrder = psValue
				Case 30012
					ReplacedOrder = psValue
				Case 31037
					OrderChainID = psValue
				Case 30028
					OrderPlacementTime = psValue
				Case 325
					UnsolicitedIndicator = psValue
				' Group count tags are recognized but not stored. Each writer recomputes the count
				' from the list size, so an incoming count that disagrees with the number of
				' entries received has no effect on output.
				Case 78, 453, 454, 539, 552, 555, 576, 1362, 1868, 1907, 2593, 10010

				' An unrecognized tag returns False at once and skips the assignment of True
				' below, which tells the caller the tag was not handled.
				Case Else
					Return False
			End Select

			blnReturn = True
		End If

		Return blnReturn
	End Function


	''' <summary>
	''' Builds an XML snapshot of the report that does not depend on MessageVersion: a root element
	''' named after the message type, the base attributes, this report's scalar fields as
	''' attributes, and its groups as child elements. Unlike BuildMessageBytes it writes the fields
	''' of every version, so it shows values the wire form of the current version leaves out. The
	''' XmlDocument is local; only the root's markup is returned.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim oDoc As New XmlDocument
		Dim oRoot As XmlNode

		' The root element's name comes from MessageType.ToString, so with the constructors above
		' it is the name of the execution-report enum member.
		oRoot = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oRoot)

		SaveBaseAttributes(oRoot)

		' Attributes are written in a fixed sequence, and every scalar here passes False to
		' SaveAttribute. The instrument-leg PromptType and clearing-instruction calls below use
		' the shorter overload without that flag.
		XMLUtil.SaveAttribute(oRoot, "ExecType", ExecType, False)
		XMLUtil.SaveAttribute(oRoot, "Account", Account, False)
		XMLUtil.SaveAttribute(oRoot, "AvgPx", AvgPx, False)
		XMLUtil.SaveAttribute(oRoot, "ClOrdID", ClOrdID, False)
		XMLUtil.SaveAttribute(oRoot, "ListID", ListID, False)
		XMLUtil.SaveAttribute(oRoot, "CumQty", CumQty, False)
		XMLUtil.SaveAttribute(oRoot, "ExecID", ExecID, False)
		XMLUtil.SaveAttribute(oRoot, "ExecRefID", ExecRefID, False)
		XMLUtil.SaveAttribute(oRoot, "ExecTransType", ExecTransType, False)
		XMLUtil.SaveAttribute(oRoot, "LastPx", LastPx, False)
		XMLUtil.SaveAttribute(oRoot, "LastParPx", LastParPx, False)
		XMLUtil.SaveAttribute(oRoot, "LastQty", LastQty, False)
		XMLUtil.SaveAttribute(oRoot, "OrderID", OrderID, False)
		XMLUtil.SaveAttribute(oRoot, "OrderQty", OrderQty, False)
		XMLUtil.SaveAttribute(oRoot, "OrdStatus", OrdStatus, False)
		XMLUtil.SaveAttribute(oRoot, "OrdType", OrdType, False)
		XMLUtil.SaveAttribute(oRoot, "OrigClOrdID", OrigClOrdID, False)
		XMLUtil.SaveAttribute(oRoot, "Price", Price, False)
		XMLUtil.SaveAttribute(oRoot, "AbbreviatedPrice", AbbreviatedPrice, False)
		XMLUtil.SaveAttribute(oRoot, "SecurityID", SecurityID, False)
		XMLUtil.SaveAttribute(oRoot, "Side", Side, False)
		XMLUtil.SaveAttribute(oRoot, "Symbol", Symbol, False)
		XMLUtil.SaveAttribute(oRoot, "CFICode", CFICode, False)


		Dim oLegNode As XmlNode
		' Each instrument leg becomes its own InstLeg child of the root, created from the same
		' document so it can be appended; an empty list adds no children.
		For Each leg As FIXInstrumentLeg In InstrumentLegs
			oLegNode = oDoc.CreateNode(XmlNodeType.Element, "InstLeg", "")
			oRoot.AppendChild(oLegNode)
			XMLUtil.SaveAttribute(oLegNode, "PromptType", leg.PromptType)
			XMLUtil.SaveAttribute(oLegNode, "MaturityRollingPrompt", leg.MaturityRollingPrompt, False)
			XMLUtil.SaveAttribute(oLegNode, "MaturityDate", leg.MaturityDate, False)
			XMLUtil.SaveAttribute(oLegNode, "MaturityAveragePrompt", leg.MaturityAveragePrompt, False)
		Next

		XMLUtil.SaveAttribute(oRoot, "Text", Text, False)

		Dim leg1 As FIXTradeLeg
		' Trade legs render themselves through AddMessageXML on the root, as allocations, parties,
		' value checks and regulatory trade IDs do below, so their element layout is defined by
		' their own classes.
		For Each leg1 In TradeLegs
			leg1.AddMessageXML(oRoot)
		Next

		XMLUtil.SaveAttribute(oRoot, "TimeInForce", TimeInForce, False)
		XMLUtil.SaveAttribute(oRoot, "ExecInst", ExecInst, False)
		XMLUtil.SaveAttribute(oRoot, "TransactTime", TransactTime, False)
		XMLUtil.SaveAttribute(oRoot, "TradeDate", TradeDate, False)
		XMLUtil.SaveAttribute(oRoot, "StopPx", StopPx, False)
		XMLUtil.SaveAttribute(oRoot, "OrdRejReason", OrdRejReason, False)
		XMLUtil.SaveAttribute(oRoot, "SecurityDesc", SecurityDesc, False)
		XMLUtil.SaveAttribute(oRoot, "MinQty", MinQty, False)
		XMLUtil.SaveAttribute(oRoot, "MDTradeEntryID", MDTradeEntryID, False)
		XMLUtil.SaveAttribute(oRoot, "LeavesQty", LeavesQty, False)
		XMLUtil.SaveAttribute(oRoot, "SecurityType", SecurityType, False)
		XMLUtil.SaveAttribute(oRoot, "MaxShow", MaxShow, False)
		XMLUtil.SaveAttribute(oRoot, "ContraTrader", ContraTrader, False)
		XMLUtil.SaveAttribute(oRoot, "ContraBroker", ContraBroker, False)
		XMLUtil.SaveAttribute(oRoot, "ContraTradeQty", ContraTradeQty, False)
		XMLUtil.SaveAttribute(oRoot, "ContraTradeTime", ContraTradeTime, False)
		XMLUtil.SaveAttribute(oRoot, "ExpireDate", ExpireDate, False)
		XMLUtil.SaveAttribute(oRoot, "CorrelationClOrdID", CorrelationClOrdID, False)
		XMLUtil.SaveAttribute(oRoot, "PurgeGroup", PurgeGroup, False)
		XMLUtil.SaveAttribute(oRoot, "TradingCollarDollarValue", TradingCollarDollarValue, False)
		XMLUtil.SaveAttribute(oRoot, "ClientId", ClientId, False)
		XMLUtil.SaveAttribute(oRoot, "OriginatorUserId", OriginatorUserId, False)
		XMLUtil.SaveAttribute(oRoot, "OrderState", OrderState, False)
		XMLUtil.SaveAttribute(oRoot, "MultiLegReportingType", MultiLegReportingType, False)
		XMLUtil.SaveAttribute(oRoot, "SecondaryExecID", SecondaryExecID, False)
		XMLUtil.SaveAttribute(oRoot, "OriginalSecondaryExecID", OriginalSecondaryExecID, False)
		XMLUtil.SaveAttribute(oRoot, "ClearingFirm", ClearingFirm, False)
		XMLUtil.SaveAttribute(oRoot, "ClearingAccount", ClearingAccount, False)
		XMLUtil.SaveAttribute(oRoot, "TraderId", TraderId, False)
		XMLUtil.SaveAttribute(oRoot, "LiquidityIndicator", LiquidityIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "TradeLiquidityIndicator", TradeLiquidityIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "AggressorIndicator", AggressorIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "TotalNumSecurites", TotalNumSecurites, False)

		For Each alloc As FIXAlloc In Allocs
			alloc.AddMessageXML(oRoot)
		Next

		For Each party As FIXParty In Parties
			party.AddMessageXML(oRoot)
		Next

		XMLUtil.SaveAttribute(oRoot, "ExecBroker", ExecBroker, False)
		XMLUtil.SaveAttribute(oRoot, "SecondaryOrderID", SecondaryOrderID, False)
		XMLUtil.SaveAttribute(oRoot, "SecurityIDSource", SecurityIDSource, False)
		XMLUtil.SaveAttribute(oRoot, "MaturityMonthYear", MaturityMonthYear, False)
		XMLUtil.SaveAttribute(oRoot, "MaturityDay", MaturityDay, False)
		XMLUtil.SaveAttribute(oRoot, "PutOrCall", PutOrCall, False)
		XMLUtil.SaveAttribute(oRoot, "StrikePrice", StrikePrice, False)
		XMLUtil.SaveAttribute(oRoot, "OptAttribute", OptAttribute, False)
		XMLUtil.SaveAttribute(oRoot, "ContractMultiplier", ContractMultiplier, False)
		XMLUtil.SaveAttribute(oRoot, "SecurityExchange", SecurityExchange, False)
		XMLUtil.SaveAttribute(oRoot, "DiscretionInst", DiscretionInst, False)
		XMLUtil.SaveAttribute(oRoot, "DiscretionOffset", DiscretionOffset, False)
		XMLUtil.SaveAttribute(oRoot, "Rule80A", Rule80A, False)
		XMLUtil.SaveAttribute(oRoot, "LastMkt", LastMkt, False)
		XMLUtil.SaveAttribute(oRoot, "TradingSessionID", TradingSessionID, False)
		XMLUtil.SaveAttribute(oRoot, "DayOrderQty", DayOrderQty, False)
		XMLUtil.SaveAttribute(oRoot, "DayCumQty", DayCumQty, False)
		XMLUtil.SaveAttribute(oRoot, "DayAvgPx", DayAvgPx, False)
		XMLUtil.SaveAttribute(oRoot, "HandlInst", HandlInst, False)
		XMLUtil.SaveAttribute(oRoot, "OpenClose", OpenClose, False)
		XMLUtil.SaveAttribute(oRoot, "ApplicationQueueDepth", ApplicationQueueDepth, False)
		XMLUtil.SaveAttribute(oRoot, "ClearingOptionalData", ClearingOptionalData, False)
		XMLUtil.SaveAttribute(oRoot, "MultiLegPositionEffects", MultiLegPositionEffects, False)
		XMLUtil.SaveAttribute(oRoot, "MultilegCoveredOrUncovered", MultilegCoveredOrUncovered, False)
		XMLUtil.SaveAttribute(oRoot, "MultilegStockClearingFirm", MultilegStockClearingFirm, False)
		XMLUtil.SaveAttribute(oRoot, "OrderOrigin", OrderOrigin, False)
		XMLUtil.SaveAttribute(oRoot, "LastBustShares", LastBustShares, False)
		XMLUtil.SaveAttribute(oRoot, "CxlQty", CxlQty, False)
		XMLUtil.SaveAttribute(oRoot, "PriceProtectionScope", PriceProtectionScope, False)
		XMLUtil.SaveAttribute(oRoot, "TradeLiquidityIndicator", TradeLiquidityIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "ExecutionInformation", ExecutionInformation, False)
		XMLUtil.SaveAttribute(oRoot, "ExecRestatementReason", ExecRestatementReason, False)
		XMLUtil.SaveAttribute(oRoot, "ExecTypeReason", ExecTypeReason, False)
		XMLUtil.SaveAttribute(oRoot, "CxlRejReason", CxlRejReason, False)
		XMLUtil.SaveAttribute(oRoot, "CrossID", CrossID, False)
		XMLUtil.SaveAttribute(oRoot, "TradeID", TradeID, False)
		XMLUtil.SaveAttribute(oRoot, "ComplexTradeID", ComplexTradeID, False)
		XMLUtil.SaveAttribute(oRoot, "ClOrdLinkID", ClOrdLinkID, False)
		XMLUtil.SaveAttribute(oRoot, "PriceType", PriceType, False)
		XMLUtil.SaveAttribute(oRoot, "ReturnCode", ReturnCode, False)
		XMLUtil.SaveAttribute(oRoot, "QtyDelta", QtyDelta, False)
		XMLUtil.SaveAttribute(oRoot, "CrossType", CrossType, False)
		XMLUtil.SaveAttribute(oRoot, "LastRptRequested", LastRptRequested, False)
		XMLUtil.SaveAttribute(oRoot, "SecondaryClOrdID", SecondaryClOrdID, False)
		XMLUtil.SaveAttribute(oRoot, "PackageID", PackageID, False)
		XMLUtil.SaveAttribute(oRoot, "RiskID", RiskID, False)
		XMLUtil.SaveAttribute(oRoot, "MatchingCode", MatchingCode, False)
		XMLUtil.SaveAttribute(oRoot, "TradeInputDevice", TradeInputDevice, False)
		XMLUtil.SaveAttribute(oRoot, "OtherParty", OtherParty, False)
		XMLUtil.SaveAttribute(oRoot, "OrderCapacity", OrderCapacity, False)
		XMLUtil.SaveAttribute(oRoot, "TradeInputSource", TradeInputSource, False)
		XMLUtil.SaveAttribute(oRoot, "AccountCode", AccountCode, False)
		XMLUtil.SaveAttribute(oRoot, "CustOrderCapacity", CustOrderCapacity, False)
		XMLUtil.SaveAttribute(oRoot, "ClientInfo", ClientInfo, False)
		XMLUtil.SaveAttribute(oRoot, "PostingAction", PostingAction, False)
		XMLUtil.SaveAttribute(oRoot, "OtherLegSecurityIDSource", OtherLegSecurityIDSource, False)
		XMLUtil.SaveAttribute(oRoot, "OtherLegSecurityID", OtherLegSecurityID, False)
		XMLUtil.SaveAttribute(oRoot, "OtherLegReferenceNo", OtherLegReferenceNo, False)
		XMLUtil.SaveAttribute(oRoot, "OtherLegLastPx", OtherLegLastPx, False)
		XMLUtil.SaveAttribute(oRoot, "MassStatusReqID", MassStatusReqID, False)
		XMLUtil.SaveAttribute(oRoot, "PostOrderIndicator", PostOrderIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "ManualOrderIndicator", ManualOrderIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "AccountType", AccountType, False)
		XMLUtil.SaveAttribute(oRoot, "ExpireTime", ExpireTime, False)
		XMLUtil.SaveAttribute(oRoot, "MemoField", MemoField, False)
		XMLUtil.SaveAttribute(oRoot, "Memo", Memo, False)
		XMLUtil.SaveAttribute(oRoot, "SelectTradeID", SelectTradeID, False)
		XMLUtil.SaveAttribute(oRoot, "MaxFloor", MaxFloor, False)
		XMLUtil.SaveAttribute(oRoot, "DiscretionMoveType", DiscretionMoveType, False)
		XMLUtil.SaveAttribute(oRoot, "DiscretionOffsetType", DiscretionOffsetType, False)
		XMLUtil.SaveAttribute(oRoot, "CopyMessageIndicator", CopyMessageIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "TradeCondition", TradeCondition, False)

		Dim oClearingInstructionsNode As XmlNode
		' Each clearing instruction gets its own ClearingInstructions element holding one
		' ClearingInstruction attribute, so two instructions give two sibling elements rather than
		' one list element.
		For Each ClearingInstruction As String In ClearingInstructions
			oClearingInstructionsNode = oDoc.CreateNode(XmlNodeType.Element, "ClearingInstructions", "")
			oRoot.AppendChild(oClearingInstructionsNode)
			XMLUtil.SaveAttribute(oClearingInstructionsNode, "ClearingInstruction", ClearingInstruction)
		Next

		XMLUtil.SaveAttribute(oRoot, "CustOrderHandlingInst", CustOrderHandlingInst, False)
		XMLUtil.SaveAttribute(oRoot, "TrdRegTSEntryTime", TrdRegTSEntryTime, False)
		XMLUtil.SaveAttribute(oRoot, "TrdRegTSTimePriority", TrdRegTSTimePriority, False)
		XMLUtil.SaveAttribute(oRoot, "ProductComplex", ProductComplex, False)
		XMLUtil.SaveAttribute(oRoot, "MarketSegmentID", MarketSegmentID, False)
		XMLUtil.SaveAttribute(oRoot, "Triggered", Triggered, False)
		XMLUtil.SaveAttribute(oRoot, "PartyIDEnteringTrader", PartyIDEnteringTrader, False)
		XMLUtil.SaveAttribute(oRoot, "PartyIDEnteringFirm", PartyIDEnteringFirm, False)
		XMLUtil.SaveAttribute(oRoot, "PartyIDExecutingUnit", PartyIDExecutingUnit, False)
		XMLUtil.SaveAttribute(oRoot, "PartyIDSessionID", PartyIDSessionID, False)
		XMLUtil.SaveAttribute(oRoot, "PartyIDExecutingTrader", PartyIDExecutingTrader, False)
		XMLUtil.SaveAttribute(oRoot, "TradingCapacity", TradingCapacity, False)
		XMLUtil.SaveAttribute(oRoot, "TradingSessionSubID", TradingSessionSubID, False)
		XMLUtil.SaveAttribute(oRoot, "ApplSeqIndicator", ApplSeqIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm, False)
		XMLUtil.SaveAttribute(oRoot, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm, False)
		XMLUtil.SaveAttribute(oRoot, "PartyIDBeneficiary", PartyIDBeneficiary, False)
		XMLUtil.SaveAttribute(oRoot, "RegulatoryText", RegulatoryText, False)
		XMLUtil.SaveAttribute(oRoot, "FreeText1", FreeText1, False)
		XMLUtil.SaveAttribute(oRoot, "FreeText2", FreeText2, False)
		XMLUtil.SaveAttribute(oRoot, "FreeText3", FreeText3, False)
		XMLUtil.SaveAttribute(oRoot, "ContingencyType", ContingencyType, False)
		XMLUtil.SaveAttribute(oRoot, "TrailingDelta", TrailingDelta, False)
		XMLUtil.SaveAttribute(oRoot, "TriggerPrice", TriggerPrice, False)
		XMLUtil.SaveAttribute(oRoot, "TriggerStop", TriggerStop, False)
		XMLUtil.SaveAttribute(oRoot, "TriggerStopTrail", TriggerStopTrail, False)
		XMLUtil.SaveAttribute(oRoot, "ActivationType", ActivationType, False)
		XMLUtil.SaveAttribute(oRoot, "ActivationValue", ActivationValue, False)
		XMLUtil.SaveAttribute(oRoot, "SelfMatchPreventionID", SelfMatchPreventionID, False)
		XMLUtil.SaveAttribute(oRoot, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction, False)

		XMLUtil.SaveAttribute(oRoot, "PreTradeAnonymity", PreTradeAnonymity, False)
		XMLUtil.SaveAttribute(oRoot, "NumOfLots", NumOfLots, False)
		XMLUtil.SaveAttribute(oRoot, "SequenceWithinMillis", SequenceWithinMillis, False)
		XMLUtil.SaveAttribute(oRoot, "NoLegExecutions", NoLegExecutions, False)
		XMLUtil.SaveAttribute(oRoot, "DeliveryStartDate", DeliveryStartDate, False)
		XMLUtil.SaveAttribute(oRoot, "DeliveryEndDate", DeliveryEndDate, False)
		XMLUtil.SaveAttribute(oRoot, "CrossExecutionType", CrossExecutionType, False)

		XMLUtil.SaveAttribute(oRoot, "VariancePrice", VariancePrice, False)
		XMLUtil.SaveAttribute(oRoot, "VarianceSize", VarianceSize, False)
		XMLUtil.SaveAttribute(oRoot, "TradeThroughAlertTypes", TradeThroughAlertTypes, False)
		XMLUtil.SaveAttribute(oRoot, "ExecutionReportID", ExecutionReportID, False)
		XMLUtil.SaveAttribute(oRoot, "BustQty", BustQty, False)
		XMLUtil.SaveAttribute(oRoot, "LinkExecID", LinkExecID, False)
		XMLUtil.SaveAttribute(oRoot, "OrderRestrictions", OrderRestrictions, False)

		XMLUtil.SaveAttribute(oRoot, "InvestmentDecision", InvestmentDecision, False)
		XMLUtil.SaveAttribute(oRoot, "ExecutionDecision", ExecutionDecision, False)
		XMLUtil.SaveAttribute(oRoot, "DirectElectronicAccess", DirectElectronicAccess, False)
		XMLUtil.SaveAttribute(oRoot, "TradingCapacity", TradingCapacity, False)
		XMLUtil.SaveAttribute(oRoot, "WaiverIndicator", WaiverIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "ClientIDCode", ClientIDCode, False)
		XMLUtil.SaveAttribute(oRoot, "ExecutionDecision", ExecutionDecision, False)
		XMLUtil.SaveAttribute(oRoot, "InvestmentDecision", InvestmentDecision, False)
		XMLUtil.SaveAttribute(oRoot, "NonExecutingBroker", NonExecutingBroker, False)
		XMLUtil.SaveAttribute(oRoot, "DirectElectronicAccess", DirectElectronicAccess, False)
		XMLUtil.SaveAttribute(oRoot, "ExecutionDecisionAlgo", ExecutionDecisionAlgo, False)
		XMLUtil.SaveAttribute(oRoot, "InvestmentDecisionAlgo", InvestmentDecisionAlgo, False)
		XMLUtil.SaveAttribute(oRoot, "DeferralIndicator", DeferralIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "ClientBranchCountry", ClientBranchCountry, False)
		XMLUtil.SaveAttribute(oRoot, "CommodityDerivIndicator", CommodityDerivIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "TradingCapacity", TradingCapacity, False)
		XMLUtil.SaveAttribute(oRoot, "SSTISystem", SSTISystem, False)
		XMLUtil.SaveAttribute(oRoot, "ESCBMembership", ESCBMembership, False)
		XMLUtil.SaveAttribute(oRoot, "PackageIndicator", PackageIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "PassiveOrder", PassiveOrder, False)

		XMLUtil.SaveAttribute(oRoot, "DeleteReason", DeleteReason, False)
		XMLUtil.SaveAttribute(oRoot, "TrdType", TrdType, False)
		XMLUtil.SaveAttribute(oRoot, "NoContraBrokers", NoContraBrokers, False)
		XMLUtil.SaveAttribute(oRoot, "FeeCode", FeeCode, False)
		XMLUtil.SaveAttribute(oRoot, "ModifySequence", ModifySequence, False)
		XMLUtil.SaveAttribute(oRoot, "OrigSession", OrigSession, False)
		XMLUtil.SaveAttribute(oRoot, "OrigCompID", OrigCompID, False)
		XMLUtil.SaveAttribute(oRoot, "OrigSubID", OrigSubID, False)
		XMLUtil.SaveAttribute(oRoot, "MassCancelID", MassCancelID, False)
		XMLUtil.SaveAttribute(oRoot, "CancelledOrderCount", CancelledOrderCount, False)
		XMLUtil.SaveAttribute(oRoot, "CTICode", CTICode, False)
		XMLUtil.SaveAttribute(oRoot, "OperatorId", OperatorId, False)

		XMLUtil.SaveAttribute(oRoot, "ClearingPrice", ClearingPrice, False)
		XMLUtil.SaveAttribute(oRoot, "ClearingSize", ClearingSize, False)
		XMLUtil.SaveAttribute(oRoot, "ClearingSymbol", ClearingSymbol, False)

		Dim oFillNode As XmlNode
		' Fills are written with all six fill fields, including the match ID and liquidity
		' indicator that the wire form leaves out.
		For Each fill As FIXFill In Fills
			oFillNode = oDoc.CreateNode(XmlNodeType.Element, "Fill", "")
			oRoot.AppendChild(oFillNode)
			XMLUtil.SaveAttribute(oFillNode, "FillPx", fill.FillPx, False)
			XMLUtil.SaveAttribute(oFillNode, "FillQty", fill.FillQty, False)
			XMLUtil.SaveAttribute(oFillNode, "FillMatchID", fill.FillMatchID, False)
			XMLUtil.SaveAttribute(oFillNode, "FillExecID", fill.FillExecID, False)
			XMLUtil.SaveAttribute(oFillNode, "FillLiquidityInd", fill.FillLiquidityInd, False)
			XMLUtil.SaveAttribute(oFillNode, "FillYieldType", fill.FillYieldType, False)
		Next

		' oLegNode is reused from the instrument-leg loop; each FIXLeg becomes a Leg element with
		' its account and position effect.
		For Each Leg As FIXLeg In Legs
			oLegNode = oDoc.CreateNode(XmlNodeType.Element, "Leg", "")
			oRoot.AppendChild(oLegNode)
			XMLUtil.SaveAttribute(oLegNode, "LegAccount", Leg.LegAccount, False)
			XMLUtil.SaveAttribute(oLegNode, "LegPositionEffect", Leg.LegPositionEffect, False)
		Next

		XMLUtil.SaveAttribute(oRoot, "SettlmntTyp", SettlmntTyp, False)
		XMLUtil.SaveAttribute(oRoot, "FutSettDate", FutSettDate, False)
		XMLUtil.SaveAttribute(oRoot, "SymbolSfx", SymbolSfx, False)
		XMLUtil.SaveAttribute(oRoot, "Product", Product, False)
		XMLUtil.SaveAttribute(oRoot, "MaturityDate", MaturityDate, False)
		XMLUtil.SaveAttribute(oRoot, "IssueDate", IssueDate, False)
		XMLUtil.SaveAttribute(oRoot, "Factor", Factor, False)
		XMLUtil.SaveAttribute(oRoot, "CountryOfIssue", CountryOfIssue, False)
		XMLUtil.SaveAttribute(oRoot, "Issuer", Issuer, False)
		XMLUtil.SaveAttribute(oRoot, "DatedDate", DatedDate, False)
		XMLUtil.SaveAttribute(oRoot, "CouponRate", CouponRate, False)
		XMLUtil.SaveAttribute(oRoot, "CashOrderQty", CashOrderQty, False)
		XMLUtil.SaveAttribute(oRoot, "PegDifference", PegDifference, False)
		XMLUtil.SaveAttribute(oRoot, "Currency", Currency, False)
		XMLUtil.SaveAttribute(oRoot, "ComplianceID", ComplianceID, False)
		XMLUtil.SaveAttribute(oRoot, "EffectiveTime", EffectiveTime, False)
		XMLUtil.SaveAttribute(oRoot, "LastSpotRate", LastSpotRate, False)
		XMLUtil.SaveAttribute(oRoot, "LastForwardPoints", LastForwardPoints, False)
		XMLUtil.SaveAttribute(oRoot, "LastCapacity", LastCapacity, False)
		XMLUtil.SaveAttribute(oRoot, "ReportToExch", ReportToExch, False)
		XMLUtil.SaveAttribute(oRoot, "Spread", Spread, False)
		XMLUtil.SaveAttribute(oRoot, "BenchmarkPrice", BenchmarkPrice, False)
		XMLUtil.SaveAttribute(oRoot, "BenchmarkPriceType", BenchmarkPriceType, False)
		XMLUtil.SaveAttribute(oRoot, "BenchmarkSecurityID", BenchmarkSecurityID, False)
		XMLUtil.SaveAttribute(oRoot, "BenchmarkSecurityIDSource", BenchmarkSecurityIDSource, False)
		XMLUtil.SaveAttribute(oRoot, "YieldType", YieldType, False)
		XMLUtil.SaveAttribute(oRoot, "Yield", Yield, False)
		XMLUtil.SaveAttribute(oRoot, "GrossTradeAmt", GrossTradeAmt, False)
		XMLUtil.SaveAttribute(oRoot, "NumDaysInterest", NumDaysInterest, False)
		XMLUtil.SaveAttribute(oRoot, "AccruedInterestAmt", AccruedInterestAmt, False)
		XMLUtil.SaveAttribute(oRoot, "IndexRatio", IndexRatio, False)
		XMLUtil.SaveAttribute(oRoot, "NetMoney", NetMoney, False)
		XMLUtil.SaveAttribute(oRoot, "SettlCurrAmt", SettlCurrAmt, False)
		XMLUtil.SaveAttribute(oRoot, "SettlementCurrency", SettlementCurrency, False)
		XMLUtil.SaveAttribute(oRoot, "SettlCurrFxRate", SettlCurrFxRate, False)
		XMLUtil.SaveAttribute(oRoot, "SettlCurrFxRateCalc", SettlCurrFxRateCalc, False)

		XMLUtil.SaveAttribute(oRoot, "OrderQty2", OrderQty2, False)
		XMLUtil.SaveAttribute(oRoot, "CoveredOrUncovered", CoveredOrUncovered, False)
		XMLUtil.SaveAttribute(oRoot, "CustDirectedOrder", CustDirectedOrder, False)
		XMLUtil.SaveAttribute(oRoot, "LegRefID", LegRefID, False)
		XMLUtil.SaveAttribute(oRoot, "SettlMethod", SettlMethod, False)

		XMLUtil.SaveAttribute(oRoot, "TrdMatchID", TrdMatchID, False)

		XMLUtil.SaveAttribute(oRoot, "PegOffsetType", PegOffsetType, False)
		XMLUtil.SaveAttribute(oRoot, "PegScope", PegScope, False)
		XMLUtil.SaveAttribute(oRoot, "MinQtyMethod", MinQtyMethod, False)
		XMLUtil.SaveAttribute(oRoot, "MaxPriceLevels", MaxPriceLevels, False)
		XMLUtil.SaveAttribute(oRoot, "LastLiquidityInd", LastLiquidityInd, False)
		XMLUtil.SaveAttribute(oRoot, "IndicativeType", IndicativeType, False)
		XMLUtil.SaveAttribute(oRoot, "InvitationRef", InvitationRef, False)
		XMLUtil.SaveAttribute(oRoot, "AlgorithmName", AlgorithmName, False)
		XMLUtil.SaveAttribute(oRoot, "RemoteAlgorithmName", RemoteAlgorithmName, False)
		XMLUtil.SaveAttribute(oRoot, "StartTime", StartTime, False)
		XMLUtil.SaveAttribute(oRoot, "SORIndicator", SORIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "LiquiditySource", LiquiditySource, False)
		XMLUtil.SaveAttribute(oRoot, "MinimumDisplayQuantity", MinimumDisplayQuantity, False)
		XMLUtil.SaveAttribute(oRoot, "TradeReportingIndicator", TradeReportingIndicator, False)

		XMLUtil.SaveAttribute(oRoot, "DirectElectronicAccess", DirectElectronicAccess, False)
		XMLUtil.SaveAttribute(oRoot, "TradingCapacity", TradingCapacity, False)
		XMLUtil.SaveAttribute(oRoot, "LiquidityProvision", LiquidityProvision, False)
		XMLUtil.SaveAttribute(oRoot, "CommodityDerivIndicator", CommodityDerivIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "InvestmentDecision", InvestmentDecision, False)
		XMLUtil.SaveAttribute(oRoot, "ExecutionDecision", ExecutionDecision, False)
		XMLUtil.SaveAttribute(oRoot, "ClientIDCode", ClientIDCode, False)
		XMLUtil.SaveAttribute(oRoot, "MiFIDID", MiFIDID, False)

		XMLUtil.SaveAttribute(oRoot, "AvgPXIndicator", AvgPXIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "AvgPxGroupID", AvgPxGroupID, False)
		XMLUtil.SaveAttribute(oRoot, "ClearingTradePriceType", ClearingTradePriceType, False)

		' *************************************************
		' LIFFE EURONEXT UTP messages
		' *************************************************
		XMLUtil.SaveAttribute(oRoot, "ClientMessageSendingTime", ClientMessageSendingTime, False)
		XMLUtil.SaveAttribute(oRoot, "OEGINFromMember", OEGINFromMember, False)
		XMLUtil.SaveAttribute(oRoot, "OEGOUTToME", OEGOUTToME, False)
		XMLUtil.SaveAttribute(oRoot, "BookINTime", BookINTime, False)
		XMLUtil.SaveAttribute(oRoot, "BookOUTTime", BookOUTTime, False)
		XMLUtil.SaveAttribute(oRoot, "OEGINFromME", OEGINFromME, False)
		XMLUtil.SaveAttribute(oRoot, "EMM", EMM, False)
		XMLUtil.SaveAttribute(oRoot, "OrderPriority", OrderPriority, False)
		XMLUtil.SaveAttribute(oRoot, "DarkExecutionInstruction", DarkExecutionInstruction, False)
		XMLUtil.SaveAttribute(oRoot, "ParentExecID", ParentExecID, False)
		XMLUtil.SaveAttribute(oRoot, "ParentSecurityID", ParentSecurityID, False)
		XMLUtil.SaveAttribute(oRoot, "UndisclosedPrice", UndisclosedPrice, False)
		XMLUtil.SaveAttribute(oRoot, "DisplayQty", DisplayQty, False)
		XMLUtil.SaveAttribute(oRoot, "UndisclosedIcebergType", UndisclosedIcebergType, False)
		XMLUtil.SaveAttribute(oRoot, "TriggeredStopTimeInForce", TriggeredStopTimeInForce, False)
		XMLUtil.SaveAttribute(oRoot, "QuoteRedID", QuoteRedID, False)
		XMLUtil.SaveAttribute(oRoot, "RFQAnswerIndicator", RFQAnswerIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "RFQConfirmationIndicator", RFQConfirmationIndicator, False)

		XMLUtil.SaveAttribute(oRoot, "ConditionalOrderFlag", ConditionalOrderFlag, False)
		XMLUtil.SaveAttribute(oRoot, "FRMARAMPLP", FRMARAMPLP, False)

		XMLUtil.SaveAttribute(oRoot, "AckPhase", AckPhase, False)
		XMLUtil.SaveAttribute(oRoot, "AckQualifiers", AckQualifiers, False)
		XMLUtil.SaveAttribute(oRoot, "TradeType", TradeType, False)
		XMLUtil.SaveAttribute(oRoot, "ExecPhase", ExecPhase, False)
		XMLUtil.SaveAttribute(oRoot, "TradeQualifier", TradeQualifier, False)

		XMLUtil.SaveAttribute(oRoot, "OEPartitionID", OEPartitionID, False)
		XMLUtil.SaveAttribute(oRoot, "LogicalAccessID", LogicalAccessID, False)

		XMLUtil.SaveAttribute(oRoot, "STPAggressorIndicator", STPAggressorIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "DisclosedQtyRandIndicator", DisclosedQtyRandIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "CancelOnDisconnectIndicator", CancelOnDisconnectIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "PegPriceType", PegPriceType, False)
		XMLUtil.SaveAttribute(oRoot, "PegOffsetValue", PegOffsetValue, False)

		XMLUtil.SaveAttribute(oRoot, "ErrorCode", ErrorCode, False)
		XMLUtil.SaveAttribute(oRoot, "CollarRejType", CollarRejType, False)

		XMLUtil.SaveAttribute(oRoot, "BreachedCollarPrice", BreachedCollarPrice, False)
		XMLUtil.SaveAttribute(oRoot, "LISTransactionID", LISTransactionID, False)

		XMLUtil.SaveAttribute(oRoot, "EvaluatedPrice", EvaluatedPrice, False)
		XMLUtil.SaveAttribute(oRoot, "MessagePriceNotation", MessagePriceNotation, False)
		XMLUtil.SaveAttribute(oRoot, "FinalSecurityID", FinalSecurityID, False)
		XMLUtil.SaveAttribute(oRoot, "FinalExecID", FinalExecID, False)
		XMLUtil.SaveAttribute(oRoot, "KillReason", KillReason, False)
		XMLUtil.SaveAttribute(oRoot, "DealAdjustIndicator", DealAdjustIndicator, False)

		XMLUtil.SaveAttribute(oRoot, "OrderHandlingInstSource", OrderHandlingInstSource, False)

		XMLUtil.SaveAttribute(oRoot, "TransactDetails", TransactDetails, False)
		XMLUtil.SaveAttribute(oRoot, "ExchangeRejectCode", ExchangeRejectCode, False)
		XMLUtil.SaveAttribute(oRoot, "AcceptanceTime", AcceptanceTime, False)

		XMLUtil.SaveAttribute(oRoot, "WorkingIndicator", WorkingIndicator, False)
		XMLUtil.SaveAttribute(oRoot, "ReplacedByOrder", ReplacedByOrder, False)
		XMLUtil.SaveAttribute(oRoot, "ReplacedOrder", ReplacedOrder, False)
		XMLUtil.SaveAttribute(oRoot, "OrderChainID", OrderChainID, False)
		XMLUtil.SaveAttribute(oRoot, "OrderPlacementTime", OrderPlacementTime, False)
		XMLUtil.SaveAttribute(oRoot, "UnsolicitedIndicator", UnsolicitedIndicator, False)

		XMLUtil.SaveAttribute(oRoot, "ParentRegulatoryTradeID", ParentRegulatoryTradeID, False)

		Dim oValueCheckNode As XmlNode

		' The variable named oValueCheckNode is reused here for SecurityAltID elements, one per
		' alternative ID, each holding both the ID and its source as attributes.
		For Each secAltID As FIXSecurityAltID In SecurityAltIDs
			oValueCheckNode = oDoc.CreateNode(XmlNodeType.Element, "SecurityAltID", "")
			oRoot.AppendChild(oValueCheckNode)
			XMLUtil.SaveAttribute(oValueCheckNode, "SecurityAltID", secAltID.SecurityAltID, False)
			XMLUtil.SaveAttribute(oValueCheckNode, "SecurityAltIDSource", secAltID.SecurityAltIDSource, False)
		Next

		For Each valCheck As FIXValueCheck In ValueChecks
			valCheck.AddMessageXML(oRoot)
		Next

		For Each regTradeID As FIXRegulatoryTradeID In RegulatoryTradeIDs
			regTradeID.AddMessageXML(oRoot)
		Next

		' Sides entries are added to a Sides container first, and the container is appended to the
		' root only when there is at least one side, so an empty list leaves no empty element.
		If Sides.Count > 0 Then
			Dim sidesNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, "Sides", "")
			For Each oSide As FIXSide In Sides
				oSide.AddMessageXML(sidesNode)
			Next
			oRoot.AppendChild(sidesNode)
		End If

		' Nested parties use the same container pattern, under an element named NestedPartyIDs,
		' appended only when the list has entries.
		If NestedParties.Count > 0 Then
			Dim nestedPartiesNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, "NestedPartyIDs", "")
			For Each nestedParty As FIXParty In NestedParties
				nestedParty.AddMessageXML(nestedPartiesNode)
			Next
			oRoot.AppendChild(nestedPartiesNode)
		End If

		' The returned string is the root element's markup, including its own tag, without any
		' document-level wrapper.
		Return oRoot.OuterXml
	End Function

#Region "Tag Declarations"

	''' <summary>
	''' Tag values are kept as strings exactly as received or assigned; this class does no numeric
	''' or date conversion, so prices, quantities and times must be converted by callers. The
	''' trailing number on a field names a tag that ParseTag maps to it, and where several numbers
	''' are listed, each of them fills the field.
	''' </summary>
	Public Account As String '1
	Public AvgPx As String '6
	Public ClOrdID As String '11
	Public CumQty As String '14
	Public ExecID As String '17
	Public ExecRefID As String '19
	Public ExecTransType As String '20
	Public LastPx As String '31
	Public LastParPx As String '669
	Public LastQty As String '32
	Public OrderID As String '37
	Public OrderQty As String '38
	Public OrdStatus As String '39
	Public OrdType As String '40
	Public OrigClOrdID As String '41
	Public Price As String '44
	Public SecurityID As String '48
	Public Side As String '54
	Public Symbol As String '55
	Public CFICode As String '461
	''' <summary>
	''' Group lists are public fields that InitMessageData replaces, so a caller holding a reference
	''' across a reset is left with the old list instead of this message's current one.
	''' </summary>
	Public InstrumentLegs As GroupList(Of FIXInstrumentLeg)
	Public Text As String '58
	Public TimeInForce As String '59
	Public ExecInst As String '18
	Public TransactTime As String '60
	Public TradeDate As String '75
	Public StopPx As String '99
	Public OrdRejReason As String '103
	Public SecurityDesc As String '107
	Public MinQty As String '110
	Public ExecType As String '150
	Public MDTradeEntryID As String '37711
	Public LeavesQty As String '151
	Public SecurityType As String '167
	Public MaxShow As String '210
	Public ContraTrader As String '337
	Public ContraBroker As String '375
	Public ContraTradeQty As String '437
	Public ContraTradeTime As String '438
	Public ExpireDate As String '432
	Public CorrelationClOrdID As String '9717
	Public PurgeGroup As String '7699
	Public TradingCollarDollarValue As String '9478
	Public ClientId As String '109
	Public OriginatorUserId As String '9139
	Public OrderState As String '9175
	Public MultiLegReportingType As String '442
	Public ClearingFirm As String '439
	Public ClearingAccount As String '440
	Public SecondaryExecID As String '527
	''' <summary>
	''' Only the 9703 case of ParseTag and the caller can set OriginalSecondaryExecID, and
	''' InitMessageData does not reset it.
	''' </summary>
	Public OriginalSecondaryExecID As String '9703
	Public AggressorIndicator As String '1057
	Public TotalNumSecurites As String '393
	Public Allocs As GroupList(Of FIXAlloc)
	Public ExecBroker As String '76
	Public TradeLegs As GroupList(Of FIXTradeLeg)
	Public TraderId As String '10012
	Public LiquidityIndicator As String '9120
	''' <summary>
	''' Several version branches share Parties but differ in which of PartyID, PartyIDSource,
	''' PartyRole and PartyRoleQualifier they write, and in what order.
	''' </summary>
	Public Parties As GroupList(Of FIXParty)


	Public SecondaryOrderID As String '198

	Public SecurityIDSource As String '22
	Public MaturityMonthYear As String '200
	Public MaturityDay As String '205
	Public PutOrCall As String '201
	Public StrikePrice As String '202
	Public SecurityExchange As String '207

	Public DiscretionInst As String '388
	Public DiscretionOffset As String '389
	Public Rule80A As String '47
	Public CustomerOrFirm As String '204
	Public LastMkt As String '30
	Public TradingSessionID As String '336
	Public DayOrderQty As String '424
	Public DayCumQty As String '425
	Public DayAvgPx As String '426
	Public HandlInst As String '21
	Public OpenClose As String '77
	Public ApplicationQueueDepth As String '6699
	Public ClearingOptionalData As String '9324
	Public MultiLegPositionEffects As String '9370
	Public MultilegCoveredOrUncovered As String '9371
	Public MultilegStockClearingFirm As String '9372
	Public OrderOrigin As String '9465
	Public LastBustShares As String '9368
	Public CxlQty As String '84
	Public PriceProtectionScope As String '9369
	''' <summary>
	''' TradeLiquidityIndicator is written under 9730 by four branches and filled only from 9730
	''' when parsing.
	''' </summary>
	Public TradeLiquidityIndicator As String '9730
	Public ExecutionInformation As String '9433
	Public ExecRestatementReason As String '378
	Public ExecTypeReason As String '2431
	Public CrossID As String '548
	Public TradeID As String '1003
	Public ComplexTradeID As String '1004
	Public ClOrdLinkID As String '583
	Public PriceType As String '423
	Public ReturnCode As String '5555
	Public QtyDelta As String '8011
	Public CrossType As String '549
	Public LastRptRequested As String '912
	Public SecondaryClOrdID As String '526
	Public PackageID As String '5883
	Public RiskID As String '5837
	Public MatchingCode As String '8002
	Public TradeInputDevice As String '579
	Public OtherParty As String '6397
	Public OrderCapacity As String '528
	Public TradeInputSource As String '578
	''' <summary>
	''' ClearingInstructions is the only group kept as bare strings; outside the Sides version it
	''' grows by one entry per 577 tag parsed.
	''' </summary>
	Public ClearingInstructions As List(Of String)
	Public AccountCode As String '6399
	Public CustOrderCapacity As String '582
	Public ClientInfo As String '5789
	Public PostingAction As String '7443
	Public OtherLegSecurityIDSource As String '7489
	Public OtherLegSecurityID As String '7773
	Public OtherLegReferenceNo As String '7774
	Public OtherLegLastPx As String '7775
	Public MassStatusReqID As String '584
	Public PostOrderIndicator As String '5003
	Public ManualOrderIndicator As String '1028
	Public AccountType As String '581
	Public ExpireTime As String '126
	Public MemoField As String '9121
	Public Memo As String '5149
	Public SelectTradeID As String '10022
	Public MaxFloor As String '111
	Public DiscretionMoveType As String '841
	Public DiscretionOffsetType As String '842
	Public CopyMessageIndicator As String '797
	Public TradeCondition As String '277
	Public CustOrderHandlingInst As String '1031
	Public TrdRegTSEntryTime As String '21009
	Public TrdRegTSTimePriority As String '21008
	Public ProductComplex As String '1227
	Public MarketSegmentID As String '1300
	Public Triggered As String '1823
	Public PartyIDEnteringTrader As String '20036
	Public PartyIDEnteringFirm As String '20007
	Public PartyIDExecutingUnit As String '20059
	Public PartyIDSessionID As String '20055
	Public PartyIDExecutingTrader As String '20012
	''' <summary>
	''' TradingCapacity is filled from 10051 or 9701 when parsing, and different branches write it
	''' under 10051, 9701 or 21051.
	''' </summary>
	Public TradingCapacity As String '10051
	Public TradingSessionSubID As String '625
	Public ApplSeqIndicator As String '28703
	Public PartyIDTakeUpTradingFirm As String '20096
	Public PartyIDOrderOriginationFirm As String '20013
	Public PartyIDBeneficiary As String '20032
	Public RegulatoryText As String '25015
	Public FreeText1 As String '25007
	Public FreeText2 As String '25008
	Public FreeText3 As String '25009
	Public TrailingDelta As String '10100
	Public TriggerPrice As String '10101
	Public TriggerStop As String '10104
	Public TriggerStopTrail As String '10105
	Public ActivationType As String '10102
	Public ActivationValue As String '10103
	Public ContingencyType As String '1385
	Public ListID As String '66
	Public SelfMatchPreventionID As String '2362 7928 9821
	Public SelfMatchPreventionInstruction As String '8000 9822
	Public DealAdjustIndicator As String '9124
	''' <summary>
	''' Fills is filled only from 1363 to 1365, 1443, 1622 and 28708, and a single branch writes it
	''' on the wire. Legs is a separate list from TradeLegs, and only tag 28715 reaches it.
	''' </summary>
	Public Fills As GroupList(Of FIXFill)
	Public Legs As GroupList(Of FIXLeg)
	Public PreTradeAnonymity As String '1091
	Public SequenceWithinMillis As String '9028
	Public NoLegExecutions As String '9029
	Public DeliveryStartDate As String '9520
	Public DeliveryEndDate As String '9521
	Public CrossExecutionType As String '9405
	Public VariancePrice As String '21050
	Public VarianceSize As String '21051
	Public TradeThroughAlertTypes As String '21098
	Public CxlRejReason As String '102
	Public ExecutionReportID As String '5017
	Public BustQty As String '5014
	Public UnderlyingPx As String '810
	Public OptionDelta As String '811
	Public Volatility As String '1188
	Public ExpirationTimeValue As String '1189
	Public RiskFreeRate As String '1190
	Public LinkExecID As String '9527
	Public OrderRestrictions As String '529
	Public InvestmentDecision As String '10048
	Public ExecutionDecision As String '10049
	Public DirectElectronicAccess As String '10050
	Public WaiverIndicator As String '8013 20124
	Public ClientBranchCountry As String '10052
	''' <summary>
	''' CommodityDerivIndicator is written under 9703, 20023 or 20126 depending on the branch.
	''' </summary>
	Public CommodityDerivIndicator As String '20126 20023 9703
	Public ClientIDCode As String '20051 9706
	Public NonExecutingBroker As String '20054
	Public ExecutionDecisionAlgo As String '20074
	Public InvestmentDecisionAlgo As String '20077
	Public DeferralIndicator As String '20075
	Public SSTISystem As String '21052
	Public ESCBMembership As String '21053 21096
	Public PackageIndicator As String '21054
	Public PassiveOrder As String '21055
	Public DeleteReason As String '285
	Public TrdType As String '828
	Public NoContraBrokers As String '382
	Public FeeCode As String '9882
	Public ModifySequence As String '9617
	Public OrigSession As String '9687
	Public OrigCompID As String '9688
	Public OrigSubID As String '9689
	Public MassCancelID As String '7695
	Public CancelledOrderCount As String '7696
	Public CTICode As String '9702
	Public OperatorId As String '25004
	Public ClearingPrice As String '21050
	Public ClearingSize As String '21051
	Public ClearingSymbol As String '21052
	Public SettlmntTyp As String '63
	Public FutSettDate As String '64
	Public SymbolSfx As String '65
	Public Product As String '460
	Public MaturityDate As String '541
	Public IssueDate As String '225
	Public Factor As String '228
	Public CountryOfIssue As String '470
	Public Issuer As String '106
	Public DatedDate As String '873
	Public CouponRate As String '223
	Public CashOrderQty As String '152
	Public PegDifference As String '211
	Public Currency As String '15
	Public ComplianceID As String '376
	Public EffectiveTime As String '168
	Public LastSpotRate As String '194
	Public LastForwardPoints As String '195
	Public LastCapacity As String '29
	Public ReportToExch As String '113
	Public Spread As String '218
	Public BenchmarkPrice As String '662
	Public BenchmarkPriceType As String '663
	Public BenchmarkSecurityID As String '699
	Public BenchmarkSecurityIDSource As String '761
	Public YieldType As String '235
	Public Yield As String '236
	Public GrossTradeAmt As String '381
	Public NumDaysInterest As String '157
	Public AccruedInterestAmt As String '159
	Public IndexRatio As String '5925
	Public NetMoney As String '118
	Public SettlCurrAmt As String '119
	Public SettlementCurrency As String '120
	Public SettlCurrFxRate As String '155
	Public SettlCurrFxRateCalc As String '156
	Public OrderQty2 As String '192
	Public CoveredOrUncovered As String '203
	Public CustDirectedOrder As String '1029
	Public LegRefID As String '654
	Public SettlMethod As String '1193
	Public SecurityAltIDs As GroupList(Of FIXSecurityAltID)
	Public ValueChecks As GroupList(Of FIXValueCheck)
	Public RegulatoryTradeIDs As GroupList(Of FIXRegulatoryTradeID)
	Public TrdMatchID As String '880
	Public OptAttribute As String '206
	Public ContractMultiplier As String '231
	Public PegOffsetType As String '836
	Public PegScope As String '840
	Public MinQtyMethod As String '1822
	Public MaxPriceLevels As String '1090
	Public LastLiquidityInd As String '851
	Public PresentValue As String '25002
	Public IndicativeType As String '25021
	Public InvitationRef As String '25023
	Public AlgorithmName As String '7111
	Public RemoteAlgorithmName As String '7112
	Public StartTime As String '7113
	Public SORIndicator As String '7116
	Public LiquiditySource As String '7117
	Public MinimumDisplayQuantity As String '7132
	Public TradeReportingIndicator As String '2524
	Public AbbreviatedPrice As String '5474
	Public NumOfLots As String '9018
	Public LiquidityProvision As String '9702
	Public MiFIDID As String '9707
	Public OrderAttributes As GroupList(Of FIXOrderAttribute)

	Public AvgPXIndicator As String '819
	Public AvgPxGroupID As String '1731
	Public ClearingTradePriceType As String '1598

	' *************************************************
	'  LIFFE EURONEXT UTP messages
	' *************************************************
	Public ClientMessageSendingTime As String '21005
	Public OEGINFromMember As String '5979
	Public OEGOUTToME As String '7764
	Public BookINTime As String '21002
	Public BookOUTTime As String '21003
	Public OEGINFromME As String '7765

	Public EMM As String '20020
	Public OrderPriority As String '21004
	Public DarkExecutionInstruction As String '20052
	Public ParentExecID As String '21094
	Public ParentSecurityID As String '21093
	Public UndisclosedPrice As String '20004
	Public DisplayQty As String '1138
	Public UndisclosedIcebergType As String '20005
	Public TriggeredStopTimeInForce As String '20175
	Public QuoteRedID As String '131
	Public RFQAnswerIndicator As String '21037
	Public RFQConfirmationIndicator As String '21038
	Public ConditionalOrderFlag As String '21800
	Public FRMARAMPLP As String '21801
	Public AckPhase As String '21013
	Public AckQualifiers As String '21014
	Public TradeType As String '21010
	Public ExecPhase As String '21023
	Public TradeQualifier As String '21080
	Public OEPartitionID As String '21019
	Public LogicalAccessID As String '21021
	Public STPAggressorIndicator As String '21015
	Public DisclosedQtyRandIndicator As String '21016
	Public CancelOnDisconnectIndicator As String '21018
	Public PegPriceType As String '1094
	''' <summary>
	''' PegOffsetValue always holds the same parsed 211 value as PegDifference, since one ParseTag
	''' case sets both.
	''' </summary>
	Public PegOffsetValue As String '211
	Public ErrorCode As String '9955
	Public CollarRejType As String '9962
	Public BreachedCollarPrice As String '21001
	Public LISTransactionID As String '21085
	Public EvaluatedPrice As String '21802
	Public MessagePriceNotation As String '21803
	Public FinalSecurityID As String '21805
	Public FinalExecID As String '21806
	Public KillReason As String '21807
	Public OrderHandlingInstSource As String '1032

	Public TransactDetails As String '9123
	Public ExchangeRejectCode As String '9058
	Public AcceptanceTime As String '9060

	Public WorkingIndicator As String '636
	Public ReplacedByOrder As String '30011
	Public ReplacedOrder As String '30012
	Public OrderChainID As String '31037
	Public OrderPlacementTime As String '30028
	Public UnsolicitedIndicator As String '325
	Public ParentRegulatoryTradeID As String '21807

	''' <summary>
	''' Sides takes side-level tags only when MessageVersion is the version tested in ParseTag.
	''' NestedParties is distinct from the NestedPartyIDs list inside each trade leg.
	''' </summary>
	Public Sides As GroupList(Of FIXSide)
	Public NestedParties As GroupList(Of FIXParty)

#End Region

End Class
