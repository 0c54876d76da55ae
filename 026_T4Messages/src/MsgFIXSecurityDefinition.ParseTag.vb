' Maps each tag/value pair of a security-definition message onto this object, either onto
' message-level properties or onto the Symbol object and the collections hanging off it. The base
' class's ParseTag sees every pair first, and only tags it declines are matched here. The Boolean
' result tells the caller whether the tag was recognized. Fields of repeating groups reach their
' entry through GetActive(piTag) on the matching collection (Events, FeedTypes, Underlyings, Legs,
' MarketSegments and others), sometimes two levels deep. Several properties are fed by more than
' one tag, so when a message carries both, the value parsed last is the one kept.
Partial Public Class MsgFIXSecurityDefinition
	Inherits MsgFIXBase


	''' <summary>
	''' Takes one tag number and its raw text value and stores the text as is; Trim on a few
	''' underlying fields is the only change made to a value here. Returns True when the tag was
	''' stored or deliberately ignored, and False only when neither the base class nor any case
	''' below matches it.
	''' </summary>
	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		' The base class has first claim, so a tag it accepts never reaches this Select; adding a
		' case below for such a tag would have no effect.
		If MyBase.ParseTag(piTag, psValue) Then Return True
		' VB runs only the first matching Case, top to bottom, so each tag number must appear in
		' one case only or later occurrences become unreachable.
		Select Case piTag
		' The request and response identifiers and types are stored on the message itself, not on
		' Symbol.
		Case 320
				SecurityReqID = psValue
		Case 321
				SecurityRequestType = psValue
		Case 322
				SecurityResponseID = psValue
		Case 323
				SecurityResponseType = psValue
		' From here most tags fill scalar properties of Symbol, the instrument being defined, with
		' a few message-level ones mixed in further down.
		Case 167
				Symbol.SecurityType   = psValue
		Case 58
			' Tag 58 is routed by MessageVersion: with MessageVersion 73 a value "abc" lands in
			' the message's Text and Symbol.Text is untouched; with any other version it lands in
			' Symbol.Text. Tag 50 below also writes Symbol.Text, so whichever of the two arrives
			' later wins there.
			If MessageVersion = 73 Then
				Text = psValue
			Else
				Symbol.Text  = psValue
			End If
		' Currency, total security count and report totals below split between Symbol and the
		' message; NoRpts, ListSeqNo, NoRelatdSym and LastUpdateTime are message-level.
		Case 15
				Symbol.Currency   = psValue
		Case 393
				Symbol.TotalNumSecurities = psValue
		Case 82
				NoRpts = psValue
		Case 67
				ListSeqNo = psValue
		Case 146
				NoRelatdSym = psValue
		Case 779
				LastUpdateTime = psValue
		Case 911
				Symbol.TotNumReports = psValue
		Case 1150
				Symbol.TradingReferencePrice = psValue
		Case 731
				Symbol.SettlPriceType = psValue
		' Both tag numbers feed HighLimitPrice, and the pair on the next case feeds LowLimitPrice;
		' if a message carries both numbers of a pair, the later one overwrites the earlier.
		Case 1149, 9558
				Symbol.HighLimitPrice = psValue
		Case 1148, 9559
				Symbol.LowLimitPrice = psValue
		Case 1151
				Symbol.SecurityGroup = psValue
		Case 1180
				Symbol.ApplID = psValue
		Case 9779
				Symbol.UserDefinedInstrument = psValue
		Case 55
				Symbol.Symbol = psValue
		Case 460
				Symbol.Product = psValue
		Case 107
				Symbol.SecurityDesc = psValue
		Case 336
				Symbol.TradingSessionID = psValue
		Case 625
				Symbol.TradingSessionSubID = psValue
		Case 48
				Symbol.SecurityID = psValue
		Case 50
				Symbol.Text = psValue
		Case 1787
				Symbol.RefTickTableID = psValue
		Case 22
				Symbol.SecurityIDSource = psValue
		Case 207
				Symbol.SecurityExchange = psValue
		Case 461
				Symbol.CFICode = psValue
		Case 462
				Symbol.UnderlyingProduct = psValue
		Case 827
				Symbol.ExpirationCycle = psValue
		' UnitOfMeasureQty is also written by tag 9554 further down, so the later of 1147 and 9554
		' in a message determines the stored value.
		Case 1147
				Symbol.UnitOfMeasureQty = psValue
		Case 201
				Symbol.PutOrCall = psValue
		Case 202
				Symbol.StrikePrice = psValue
		' Each of these paired cases accepts two alternative tag numbers for the same Symbol
		' property, with the same last-one-wins rule.
		Case 2577, 28836
				Symbol.StrikePricePrecision = psValue
		Case 2576, 28835
				Symbol.PricePrecision = psValue
		Case 2574, 28838
				Symbol.LowExercisePriceOptionIndicator = psValue
		Case 2575, 28837
				Symbol.BlockTradeEligibilityIndicator = psValue
		Case 1197
				Symbol.ValuationMethod = psValue
		Case 1193, 9556
				Symbol.SettlMethod = psValue
		Case 2579, 28834
				Symbol.SettlSubMethod = psValue
		Case 947
				Symbol.StrikeCurrency = psValue
		Case 562, 9550
				Symbol.MinTradeVol = psValue
		Case 1140, 9551
				Symbol.MaxTradeVol = psValue
		Case 120
				Symbol.SettlCurrency = psValue
		Case 1142
				Symbol.MatchAlgorithm = psValue
		Case 762
				Symbol.SecuritySubType = psValue
		Case 28900
				Symbol.LegRatioMultiplier = psValue
		Case 32763
				Symbol.PriceNotation = psValue
		Case 896
				Symbol.LastFragment = psValue
		Case 1143
				Symbol.MaxPriceVariation = psValue
		Case 200
				Symbol.MaturityMonthYear = psValue
		Case 205
				Symbol.MaturityDay = psValue
		' MinPriceIncrement is also written by tag 5046 near the end of this Select; the later
		' arrival wins.
		Case 969
				Symbol.MinPriceIncrement = psValue
		Case 28888
				Symbol.MinPriceIncrementClearing = psValue
		Case 1146
				Symbol.MinPriceIncrementAmount = psValue
		Case 9787
				Symbol.DisplayFactor = psValue
		Case 9850
				Symbol.MinCabPrice = psValue
		Case 6350
				Symbol.TickRule = psValue
		Case 9800
				Symbol.PriceDisplayFormat = psValue
		Case 5770
				Symbol.PriceRatio = psValue
		Case 1435
				Symbol.ContractMultiplierUnit = psValue
		Case 1439
				Symbol.FlowScheduleType = psValue
		Case 231
				Symbol.ContractMultiplier = psValue
		' UnitofMeasure is also written by tag 9553 below.
		Case 996
				Symbol.UnitofMeasure = psValue
		Case 1940
				Symbol.AssetType = psValue
		Case 29831
				Symbol.AssetSubType = psValue
		Case 5818
				Symbol.DecayQuantity = psValue
		Case 5819
				Symbol.DecayStartDate = psValue
		Case 5849
				Symbol.OriginalContractSize = psValue
		Case 5796
				Symbol.TradingReferenceDate = psValue
		' OpenInterestQty and ClearedVolume each accept two tag numbers.
		Case 746, 5792
				Symbol.OpenInterestQty = psValue
		Case 5791, 9557
				Symbol.ClearedVolume = psValue
		Case 980
				Symbol.SecurityUpdateAction = psValue
		Case 1482
				Symbol.OptPayoutType = psValue
		Case 1199
				Symbol.CapPrice = psValue
		Case 1200
				Symbol.FloorPrice = psValue
		Case 541
				Symbol.MaturityDate = psValue
		Case 206
				Symbol.OptAttribute = psValue
		Case 1194
				Symbol.ExerciseStyle = psValue
		Case 9064
				Symbol.ExchangeSilo = psValue
		Case 2578, 28832
				Symbol.OrigStrikePrice = psValue
		Case 25034, 25100
				Symbol.ContractGenerationNumber = psValue
		Case 6937
				Symbol.Asset = psValue
		Case 37702
				Symbol.MainFraction = psValue
		Case 37703
				Symbol.SubFraction = psValue
		Case 5799
				Symbol.MatchEventIndicator = psValue
		Case 1682
				Symbol.MDSecurityTradingStatus = psValue
		' Event fields go into the entry of Symbol.Events that GetActive returns for this tag, not
		' onto Symbol itself.
		Case 865
				Symbol.Events.GetActive(piTag).EventType = psValue
		Case 866
				Symbol.Events.GetActive(piTag).EventDate = psValue
		Case 1145
				Symbol.Events.GetActive(piTag).EventTime = psValue
		' Feed type and market depth go into the Symbol.FeedTypes entry returned by GetActive.
		Case 1022
				Symbol.FeedTypes.GetActive(piTag).MDFeedType = psValue
		Case 264
				Symbol.FeedTypes.GetActive(piTag).MarketDepth = psValue
		' Underlying fields go into the Symbol.Underlyings entry returned by GetActive(piTag). The
		' symbol is trimmed, so a value of "  ABC " is stored as "ABC".
		Case 311
				Symbol.Underlyings.GetActive(piTag).UnderlyingSymbol = Trim(psValue)
		Case 310
				Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityType = psValue
		Case 307
				Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityDes = psValue
		Case 313
				Symbol.Underlyings.GetActive(piTag).UnderlyingMaturityMonthYear = psValue
		Case 314
				Symbol.Underlyings.GetActive(piTag).UnderlyingMaturityDay = psValue
		Case 315
				Symbol.Underlyings.GetActive(piTag).UnderlyingPutOrCall = psValue
		Case 316
				Symbol.Underlyings.GetActive(piTag).UnderlyingStrikePrice = psValue
		Case 308
				Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityExchange = psValue
		Case 319
				Symbol.Underlyings.GetActive(piTag).RatioQty = psValue
		Case 436
				Symbol.Underlyings.GetActive(piTag).UnderlyingContractMultiplier = psValue
		Case 463
				Symbol.Underlyings.GetActive(piTag).UnderlyingCFICode = psValue
		Case 542
				Symbol.Underlyings.GetActive(piTag).UnderlyingMaturitDate = psValue
		' Tag 54 here sets Side on the underlying entry, not on the message.
		Case 54
				Symbol.Underlyings.GetActive(piTag).Side = psValue
		Case 20010
				Symbol.Underlyings.GetActive(piTag).TradingGroupInfo = psValue
		Case 326
				Symbol.Underlyings.GetActive(piTag).SecurityTradingStatus = psValue
		Case 9013
				Symbol.Underlyings.GetActive(piTag).IncrementPrice = psValue
		Case 9014
				Symbol.Underlyings.GetActive(piTag).IncrementQty = psValue
		Case 9015
				Symbol.Underlyings.GetActive(piTag).MinPrice = psValue
		Case 9016
				Symbol.Underlyings.GetActive(piTag).MaxPrice = psValue
		Case 9017
				Symbol.Underlyings.GetActive(piTag).LotSize = psValue
		Case 9083
				Symbol.Underlyings.GetActive(piTag).NumOfDecimalPrice = psValue
		Case 9084
				Symbol.Underlyings.GetActive(piTag).NumOfDecimalQty = psValue
		Case 9030
				Symbol.Underlyings.GetActive(piTag).BaseNumLots = psValue
		Case 9032
				Symbol.Underlyings.GetActive(piTag).TickValue = psValue
		Case 9132
				Symbol.Underlyings.GetActive(piTag).LegacyTickValue = psValue
		Case 9061
				Symbol.Underlyings.GetActive(piTag).ProductId = psValue
		Case 9085
				Symbol.Underlyings.GetActive(piTag).Granularity = psValue
		Case 9086
				Symbol.Underlyings.GetActive(piTag).ScreenLastTradeDate = psValue
		Case 9087
				Symbol.Underlyings.GetActive(piTag).ContractSize = psValue
		Case 9091
				Symbol.Underlyings.GetActive(piTag).ClearedAlias = psValue
		Case 9092
				Symbol.Underlyings.GetActive(piTag).Denominator = psValue
		Case 9093
				Symbol.Underlyings.GetActive(piTag).InitialMargin = psValue
		Case 9095
				Symbol.Underlyings.GetActive(piTag).ProductType = psValue
		Case 9002
				Symbol.Underlyings.GetActive(piTag).ImpliedType = psValue
		' Primary and secondary leg symbols are trimmed like UnderlyingSymbol, so padded values
		' compare equal to unpadded ones.
		Case 9004
				Symbol.Underlyings.GetActive(piTag).PrimaryLegSymbol = Trim(psValue)
		Case 9005
				Symbol.Underlyings.GetActive(piTag).SecondaryLegSymbol = Trim(psValue)
		Case 9217
				Symbol.Underlyings.GetActive(piTag).TestMarketIndicator = psValue
		' The three strike fields are trimmed too; the other underlying fields keep their value
		' exactly as received.
		Case 9400
				Symbol.Underlyings.GetActive(piTag).IncrementStrike = Trim(psValue)
		Case 9401
				Symbol.Underlyings.GetActive(piTag).MinStrike = Trim(psValue)
		Case 9402
				Symbol.Underlyings.GetActive(piTag).MaxStrike = Trim(psValue)
		Case 31300
				Symbol.Underlyings.GetActive(piTag).UnderlyingMarketSegmentID = psValue
		Case 309
				Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityID = psValue
		Case 305
				Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityIDSource = psValue
		Case 435
				Symbol.Underlyings.GetActive(piTag).UnderlyingCouponRate = psValue
		Case 2041
				Symbol.Underlyings.GetActive(piTag).UnderlyingDatedDate = psValue
		Case 2042
				Symbol.Underlyings.GetActive(piTag).UnderlyingInterestAccrualDate = psValue
		Case 242
				Symbol.Underlyings.GetActive(piTag).UnderlyingIssueDate = psValue
		Case 245
				Symbol.Underlyings.GetActive(piTag).UnderlyingRepurchaseRate = psValue
		Case 246
				Symbol.Underlyings.GetActive(piTag).UnderlyingFactor = psValue
		Case 256
				Symbol.Underlyings.GetActive(piTag).UnderlyingCreditRating = psValue
		Case 595
				Symbol.Underlyings.GetActive(piTag).UnderlyingInstrRegistry = psValue
		Case 998
				Symbol.Underlyings.GetActive(piTag).UnderlyingUnitOfMeasure = psValue
		Case 318
				Symbol.Underlyings.GetActive(piTag).UnderlyingCurrency = psValue
		Case 1039
				Symbol.Underlyings.GetActive(piTag).UnderlyingSettlMethod = psValue
		Case 9040
				Symbol.Underlyings.GetActive(piTag).OffExchangeIncrementPrice = psValue
		Case 9133
				Symbol.Underlyings.GetActive(piTag).ScreenTickValue = psValue
		' This BlockTickValue belongs to the underlying entry; tag 9552 further down writes a
		' separate BlockTickValue on Symbol.
		Case 9134
				Symbol.Underlyings.GetActive(piTag).BlockTickValue = psValue
		Case 9041
				Symbol.Underlyings.GetActive(piTag).OffExchangeIncrementQty = psValue
		Case 9026
				Symbol.Underlyings.GetActive(piTag).HedgeProductID = psValue
		Case 9900
				Symbol.Underlyings.GetActive(piTag).UnderlyingAccruedPremiumAmt = psValue
		Case 9901
				Symbol.Underlyings.GetActive(piTag).UnderlyingEventPaymentAmt = psValue
		Case 9902
				Symbol.Underlyings.GetActive(piTag).UnderlyingAlignmentInterestRate = psValue
		Case 9903
				Symbol.Underlyings.GetActive(piTag).UnderlyingRepurchaseDate = psValue
		Case 9904
				Symbol.Underlyings.GetActive(piTag).UnderlyingInterpolationFactor = psValue
		Case 9034
				Symbol.Underlyings.GetActive(piTag).OverrideBlockMin = psValue
		Case 9049
				Symbol.Underlyings.GetActive(piTag).UDSAllowed = psValue
		Case 9069
				Symbol.Underlyings.GetActive(piTag).RefSprdProductID = psValue
		Case 916
				Symbol.Underlyings.GetActive(piTag).StartDate = psValue
		Case 917
				Symbol.Underlyings.GetActive(piTag).EndDate = psValue
		Case 1304
				Symbol.Underlyings.GetActive(piTag).StrikeExerciseStyle = psValue
		Case 9062
				Symbol.Underlyings.GetActive(piTag).ProductName = psValue
		Case 9063
				Symbol.Underlyings.GetActive(piTag).ProductDescr = psValue
		Case 9025
				Symbol.Underlyings.GetActive(piTag).Clearable = psValue
		Case 9027
				Symbol.Underlyings.GetActive(piTag).HedgeMarketID = psValue
		Case 9033
				Symbol.Underlyings.GetActive(piTag).HedgeOnly = psValue
		Case 9042
				Symbol.Underlyings.GetActive(piTag).HomeExchange = psValue
		Case 9043
				Symbol.Underlyings.GetActive(piTag).IsDividendAdjusted = psValue
		Case 9100
				Symbol.Underlyings.GetActive(piTag).PriceDenomination = psValue
		Case 9101
				Symbol.Underlyings.GetActive(piTag).PriceUnit = psValue
		Case 9185
				Symbol.Underlyings.GetActive(piTag).NumOfDecimalsStrikePrice = psValue
		Case 9022
				Symbol.Underlyings.GetActive(piTag).NumOfCycles = psValue
		Case 9024
				Symbol.Underlyings.GetActive(piTag).LotSizeMultiplier = psValue
		Case 9200
				Symbol.Underlyings.GetActive(piTag).StripType = psValue
		Case 9201
				Symbol.Underlyings.GetActive(piTag).StripID = psValue
		Case 9202
				Symbol.Underlyings.GetActive(piTag).StripName = psValue
		Case 9203
				Symbol.Underlyings.GetActive(piTag).BlockOnly = psValue
		Case 9204
				Symbol.Underlyings.GetActive(piTag).FlexAllowed = psValue
		Case 9205
				Symbol.Underlyings.GetActive(piTag).GTAllowed = psValue
		Case 9206
				Symbol.Underlyings.GetActive(piTag).FlexStrikeAllowed = psValue
		Case 9300
				Symbol.Underlyings.GetActive(piTag).HubID = psValue
		Case 9301
				Symbol.Underlyings.GetActive(piTag).HubName = psValue
		Case 9302
				Symbol.Underlyings.GetActive(piTag).HubAlias = psValue
		Case 9303
				Symbol.Underlyings.GetActive(piTag).PhysicalCode = psValue
		Case 9215
				Symbol.Underlyings.GetActive(piTag).MiFIDRegulatedMarket = psValue
		Case 9216
				Symbol.Underlyings.GetActive(piTag).AONAllowed = psValue
		Case 9074
				Symbol.Underlyings.GetActive(piTag).MarketTransparencyType = psValue
		Case 9075
				Symbol.Underlyings.GetActive(piTag).ProductGroup = psValue
		Case 9425
				Symbol.Underlyings.GetActive(piTag).NonCommoditizedMarket = psValue
		' Tag 457 stores nothing: GetActive is called only for its effect on Symbol.Underlyings
		' and the entry it returns is discarded.
		Case 457
				Symbol.Underlyings.GetActive(piTag)
		' Two-level lookup: GetActive picks the underlying entry, then GetActive on that entry's
		' UnderlyingSecurityAltID collection picks the alternate-ID entry, both with the same tag
		' number.
		Case 458
				Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityAltID.GetActive(piTag).SecurityAltID = psValue
		Case 459
				Symbol.Underlyings.GetActive(piTag).UnderlyingSecurityAltID.GetActive(piTag).SecurityAltIDSource = psValue
		' Tag 887 likewise only calls GetActive and discards the result; 888 and 889 then fill the
		' UnderlyingStips entry nested under the active underlying.
		Case 887
				Symbol.Underlyings.GetActive(piTag)
		Case 888
				Symbol.Underlyings.GetActive(piTag).UnderlyingStips.GetActive(piTag).UnderlyingStipType = psValue
		Case 889
				Symbol.Underlyings.GetActive(piTag).UnderlyingStips.GetActive(piTag).UnderlyingStipValue = psValue
		' Instrument attribute type and value go into the Symbol.InstAttribs entry returned by
		' GetActive.
		Case 871
				Symbol.InstAttribs.GetActive(piTag).InstAttribType = psValue
		Case 872
				Symbol.InstAttribs.GetActive(piTag).InstAttribValue = psValue
		' Leg fields go into the Symbol.Legs entry returned by GetActive; LegMaturityDate (tag
		' 611) is handled at the end of this Select but lands in the same collection.
		Case 600
				Symbol.Legs.GetActive(piTag).LegSymbol = psValue
		Case 623
				Symbol.Legs.GetActive(piTag).LegRatioQty = psValue
		Case 624
				Symbol.Legs.GetActive(piTag).LegSide = psValue
		Case 608
				Symbol.Legs.GetActive(piTag).LegCFICode = psValue
		Case 764
				Symbol.Legs.GetActive(piTag).LegSecuritySubType = psValue
		Case 602
				Symbol.Legs.GetActive(piTag).LegSecurityID = psValue
		Case 603
				Symbol.Legs.GetActive(piTag).LegSecurityIDSource = psValue
		Case 556
				Symbol.Legs.GetActive(piTag).LegCurrency = psValue
		Case 609
				Symbol.Legs.GetActive(piTag).LegSecurityType = psValue
		Case 610
				Symbol.Legs.GetActive(piTag).LegMaturityMonthYear = psValue
		Case 612
				Symbol.Legs.GetActive(piTag).LegStrikePrice = psValue
		Case 1358
				Symbol.Legs.GetActive(piTag).LegPutOrCall = psValue
		Case 942
				Symbol.Legs.GetActive(piTag).LegStrikeCurrency = psValue
		Case 566
				Symbol.Legs.GetActive(piTag).LegPrice = psValue
		Case 30810
				Symbol.Legs.GetActive(piTag).LegRelatedPrice = psValue
		Case 30419
				Symbol.Legs.GetActive(piTag).LegRelatedPriceType = psValue
		Case 31194
				Symbol.Legs.GetActive(piTag).LegTradingStyle = psValue
		Case 1017
				Symbol.Legs.GetActive(piTag).LegOptionDelta = psValue
		Case 616
				Symbol.Legs.GetActive(piTag).LegSecurityExchange = psValue
		Case 5795
				Symbol.Legs.GetActive(piTag).LegSecurityGroup = psValue
		Case 620
				Symbol.Legs.GetActive(piTag).LegSecurityDesc = psValue
		' Lot type and minimum lot size go into the Symbol.LotTypes entry returned by GetActive.
		Case 1093
				Symbol.LotTypes.GetActive(piTag).LotType = psValue
		Case 1231
				Symbol.LotTypes.GetActive(piTag).MinLotSize = psValue
		' These alternate IDs belong to Symbol itself and are kept apart from the underlying-level
		' alternate IDs filled by tags 458 and 459.
		Case 455
				Symbol.SecurityAltIDs.GetActive(piTag).SecurityAltID = psValue
		Case 456
				Symbol.SecurityAltIDs.GetActive(piTag).SecurityAltIDSource = psValue
		Case 9365
				Symbol.PremPriceTickBreakPoint = psValue
		Case 9366
				Symbol.PremPriceTickAbove = psValue
		Case 9367
				Symbol.PremPriceTickBelow = psValue
		' ReturnCode and RejectReasonCode are message-level even though they sit among Symbol
		' cases.
		Case 5555
				ReturnCode = psValue
		Case 9466
				RejectReasonCode = psValue
		' Market segment fields go into the Symbol.MarketSegments entry returned by GetActive.
		Case 1300
				Symbol.MarketSegments.GetActive(piTag).MarketSegmentID = psValue
		Case 1144
				Symbol.MarketSegments.GetActive(piTag).ImpliedMarketIndicator = psValue
		Case 1377
				Symbol.MarketSegments.GetActive(piTag).MultilegModel = psValue
		Case 423
				Symbol.MarketSegments.GetActive(piTag).PriceType = psValue
		Case 28876
				Symbol.MarketSegments.GetActive(piTag).PostTradeAnonymity = psValue
		Case 28878
				Symbol.MarketSegments.GetActive(piTag).SettlBusinessDays = psValue
		' Tags 2550 and 28805 only call GetActive on MarketSegments for its effect and store no
		' value.
		Case 2550, 28805
				Symbol.MarketSegments.GetActive(piTag)
		' Two-level lookup: the active market segment, then its PriceRangeRules entry, both
		' selected with the same tag number.
		Case 2556, 28806
				Symbol.MarketSegments.GetActive(piTag).PriceRangeRules.GetActive(piTag).PriceRangeRuleID = psValue
		' Tags 2558 and 28829 only call GetActive and discard the entry; tags 647, 648, 2447 and
		' 28828 then fill the QuoteSizeRules entry nested under the active market segment.
		Case 2558, 28829
				Symbol.MarketSegments.GetActive(piTag)
		Case 647
				Symbol.MarketSegments.GetActive(piTag).QuoteSizeRules.GetActive(piTag).MinBidSize = psValue
		Case 648
				Symbol.MarketSegments.GetActive(piTag).QuoteSizeRules.GetActive(piTag).MinOfferSize = psValue
		Case 2447, 28828
				Symbol.MarketSegments.GetActive(piTag).QuoteSizeRules.GetActive(piTag).FastMarketIndicator = psValue
		' NumberOfSecurities is message-level and separate from Symbol.TotalNumSecurities, which
		' tag 393 sets.
		Case 28614
				NumberOfSecurities = psValue
		Case 1227
				Symbol.ProductComplex = psValue
		Case 965
				SecurityStatus = psValue
		Case 28816
				PrevAdjustedOpenInterest = psValue
		Case 28817
				PrevUnadjustedOpenInterest = psValue
		' Both 730 and 734 feed PriorSettlPrice, and the later one in a message is kept.
		Case 730, 734
				PriorSettlPrice = psValue
		Case 811
				PriceDelta = psValue
		Case 28904
				RiskSensitivityFactor = psValue
		Case 28818
				PrevSettlPx = psValue
		Case 140
				PrevClosePx = psValue
		Case 60
				TransactTime = psValue
		Case 1028
				ManualOrderIndicator = psValue
		Case 5149
				Memo = psValue
		Case 9776
				AutoQuoteRequest = psValue
		Case 40
				SupportedOrderTypes = psValue
		' Second writer of Symbol.MinPriceIncrement besides tag 969; whichever arrives later
		' replaces the other.
		Case 5046
				Symbol.MinPriceIncrement = psValue
		' Instrument party fields go into the Symbol.InstrumentParties entry returned by
		' GetActive.
		Case 1019
				Symbol.InstrumentParties.GetActive(piTag).InstrumentPartyID = psValue
		Case 1050
				Symbol.InstrumentParties.GetActive(piTag).InstrumentPartyIDSource = psValue
		Case 1051
				Symbol.InstrumentParties.GetActive(piTag).InstrumentPartyRole = psValue
		Case 2378
				Symbol.InstrumentParties.GetActive(piTag).InstrumentPartyRoleQualifier = psValue
		' Block details sit one level under the active underlying entry, reached through two
		' GetActive calls with the same tag.
		Case 9071
				Symbol.Underlyings.GetActive(piTag).BlockDetails.GetActive(piTag).BlockDetailsBlockType = psValue
		Case 9072
				Symbol.Underlyings.GetActive(piTag).BlockDetails.GetActive(piTag).BlockDetailsTradeType = psValue
		Case 9073
				Symbol.Underlyings.GetActive(piTag).BlockDetails.GetActive(piTag).BlockDetailsMinQty = psValue
		' Issuer, coupon and issue fields below are scalar properties of Symbol.
		Case 28890
				Symbol.DepositType = psValue
		Case 106
				Symbol.Issuer = psValue
		Case 225
				Symbol.IssueDate = psValue
		Case 223
				Symbol.CouponRate = psValue
		Case 28895
				Symbol.PreviousCouponPaymentDate = psValue
		Case 224
				Symbol.CouponPaymentDate = psValue
		Case 1950
				Symbol.CouponDayCount = psValue
		Case 1946
				Symbol.CouponType = psValue
		Case 470
				Symbol.CountryOfIssue = psValue
		Case 561
				Symbol.RoundLot = psValue
		Case 25170
				Symbol.FlatIndicator = psValue
		Case 25215
				Symbol.ContractIdentificationEligibility = psValue
		Case 25216
				Symbol.IsPrimary = psValue
		' Three alternative tag numbers all write Symbol.ContractDate; the last one parsed is
		' kept.
		Case 2962, 9808, 30866
				Symbol.ContractDate = psValue
		Case 32865
				Symbol.ContractDateType = psValue
		Case 32340
				Symbol.ContractMonthYear = psValue
		Case 25187
				Symbol.ContractWeek = psValue
		Case 25188
				Symbol.ContractWeekYear = psValue
		Case 30865
				Symbol.ContractCycleType = psValue
		Case 25186
				Symbol.ContractDisplayInstruction = psValue
		Case 30341
				Symbol.QuotingStartTime = psValue
		Case 30345
				Symbol.QuotingEndTime = psValue
		Case 31803
				Symbol.InstrumentAuctionType = psValue
		Case 28913
				Symbol.MidpointTrading = psValue
		Case 28914
				Symbol.MidpointExecVenueID = psValue
		Case 30762
				Symbol.WarrantType = psValue
		Case 25200
				Symbol.CoverIndicator = psValue
		' TrdType goes into the Symbol.TesTickRules entry returned by GetActive.
		Case 828
				Symbol.TesTickRules.GetActive(piTag).TrdType = psValue
		' These timing and routing fields, together with ErrorCode, are stored on the message
		' rather than on Symbol.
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
		Case 9955
				ErrorCode = psValue
		Case 31865
				Symbol.ContractCycleSubType = psValue
		' ContractFrequency accepts two tag numbers with the same last-one-wins rule.
		Case 2982, 30867
				Symbol.ContractFrequency = psValue
		Case 25210
				Symbol.DisplayDay = psValue
		Case 25220
				Symbol.DisplayRelativeDay = psValue
		Case 25212
				Symbol.DisplayWeek = psValue
		Case 25239
				Symbol.DisplayDayOfWeek = psValue
		Case 25211
				Symbol.DisplayMonth = psValue
		Case 25189
				Symbol.DisplayQuarter = psValue
		Case 25214
				Symbol.DisplaySeason = psValue
		Case 25213
				Symbol.DisplayYear = psValue
		Case 28791
				Symbol.DisplayName = psValue
		Case 25221
				Symbol.VolatilityCorridorOpeningAuction = psValue
		Case 25222
				Symbol.VolatilityCorridorIntradayAuction = psValue
		Case 25223
				Symbol.VolatilityCorridorClosingAuction = psValue
		Case 25224
				Symbol.VolatilityCorridorContinuous = psValue
		' Classification reason and value go into the Symbol.SecurityClassifications entry
		' returned by GetActive.
		Case 1583
				Symbol.SecurityClassifications.GetActive(piTag).Reason = psValue
		Case 1584
				Symbol.SecurityClassifications.GetActive(piTag).Value = psValue
		Case 100
				ExDestination = psValue
		' Tags 9552 to 9554 write Symbol properties that other tags also set: BlockTickValue by
		' name only, while UnitofMeasure and UnitOfMeasureQty are shared with tags 996 and 1147.
		Case 9552
				Symbol.BlockTickValue = psValue
		Case 9553
				Symbol.UnitofMeasure = psValue
		Case 9554
				Symbol.UnitOfMeasureQty = psValue
		' Collar, product group, spread and match type are message-level fields.
		Case 9560
				TradingCollarVariationType = psValue
		Case 9561
				TradingCollarVariation = psValue
		Case 9749
				ProductGroupCode = psValue
		Case 9751
				SpreadType = psValue
		Case 574
				MatchType = psValue
		' The option expiration type and the trade, notice, delivery and valuation dates below are
		' scalar Symbol properties.
		Case 9461
				Symbol.OptionExpirationType = psValue
		Case 9801
				Symbol.FirstTradeDate = psValue
		Case 9802
				Symbol.LastTradeDate = psValue
		Case 9803
				Symbol.FirstNoticeDate = psValue
		Case 9804
				Symbol.LastNoticeDate = psValue
		Case 9805
				Symbol.FirstDeliveryDate = psValue
		Case 9806
				Symbol.LastDeliveryDate = psValue
		Case 9807
				Symbol.ValuationDate = psValue
		Case 611
				Symbol.Legs.GetActive(piTag).LegMaturityDate = psValue
		' These tags are recognized but store nothing: their empty case still falls through to
		' Return True, so the caller does not treat them as unknown.
		Case 454, 555, 711, 864, 870, 1018, 1141, 1205, 1234, 1310, 9070
		' Only a tag matched by no case here, after the base class also declined it, yields False.
		Case Else
			Return False

		End Select
		' Reached by every matched case, including the empty one and the cases that only call
		' GetActive.
		Return True
	End Function

End Class
