Imports T4.FIXUtil

Partial Public Class MsgFIXSecurityDefinition
    Inherits MsgFIXBase

    ''' <summary>
    ''' Builds the whole message text in one pass and returns it encoded. The method itself stores
    ''' nothing outside the local builder, so calling it again after changing Symbol or message
    ''' properties produces fresh bytes. Which fields appear, their order and the Boolean passed
    ''' beside each are fixed per version inside the Select Case below. A change to one version's
    ''' layout must therefore be made in that version's own Case, and some Cases serve several
    ''' versions at once through comma lists.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' The builder collects text in exactly the order AddTag is called, and nothing is removed
        ' or reordered afterwards, so the sequence of calls below is the sequence of fields in the
        ' output. The header from BaseBuildMessage is appended before the Select Case, so every
        ' body tag follows it whichever version is chosen.
        Dim message As New System.Text.StringBuilder

        ' Main header
        message.Append(BaseBuildMessage())

        Select Case CType(MessageVersion, FixMessageVersion)

            ' The first three fields come from the message's own request and response properties
            ' and are passed with False. Every Symbol-derived field after them is passed with
            ' True, except the nested 457 count. Whatever AddTag does with that flag, keeping it
            ' per tag is what preserves this branch's present output.
            Case FixMessageVersion.ICE
                AddTag(message, "322", SecurityResponseID, False)
                AddTag(message, "323", SecurityResponseType, False)
                AddTag(message, "320", SecurityReqID, False)
                ' Instrument identity is read straight from Symbol, and SecurityID is written
                ' before Symbol, giving 48 then 55. CME_FIXFAST writes 55 before 48, so tag order
                ' is per branch and is not shared between versions.
                AddTag(message, "48", Symbol.SecurityID, True)
                AddTag(message, "55", Symbol.Symbol, True)
                AddTag(message, "9064", Symbol.ExchangeSilo, True)
                ' TotalNumSecurities is a Symbol property, while the NoRpts and ListSeqNo values
                ' on the next two lines belong to the message object. List-position data and
                ' instrument data are therefore set in different places by whoever fills this
                ' message before building.
                AddTag(message, "393", Symbol.TotalNumSecurities, True)
                AddTag(message, "82", NoRpts, True)
                AddTag(message, "67", ListSeqNo, True)
                AddTag(message, "58", Symbol.Text, True)
                ' Tag 711 is the underlying count, taken from Symbol.Underlyings.Count and passed
                ' even when the collection is empty. The loop then writes one block per underlying
                ' in collection order. With two underlyings, for example, the output is 711
                ' carrying 2, then a full block for the first item starting with 311, then a full
                ' block for the second item starting with 311 again.
                AddTag(message, "711", Symbol.Underlyings.Count, True)
                For Each underlying In Symbol.Underlyings
                    ' Tag 311 opens each underlying block. Under the FIX repeating-group
                    ' convention a reader finds the start of each new entry by its first field.
                    ' Inserting any tag ahead of 311 inside this loop would change how the blocks
                    ' are split.
                    AddTag(message, "311", underlying.UnderlyingSymbol, True)
                    AddTag(message, "309", underlying.UnderlyingSecurityID, True)
                    AddTag(message, "305", underlying.UnderlyingSecurityIDSource, True)
                    ' A second-level group is nested inside the current underlying. Tag 457 holds
                    ' that underlying's alternate-ID count, and it is the one call in this loop
                    ' passed with False. For an underlying with three alternate IDs the inner loop
                    ' writes 458 and 459 three times before the outer block continues. With none,
                    ' only the count reaches AddTag.
                    AddTag(message, "457", underlying.UnderlyingSecurityAltID.Count, False)
                    For Each underlyingSecurityID In underlying.UnderlyingSecurityAltID
                        ' Each inner entry starts with 458 and pairs it with its 459 source from
                        ' the same item, so IDs and sources never get crossed between items. The
                        ' pair must stay in the order 458 then 459 to keep 458 as the entry
                        ' delimiter.
                        AddTag(message, "458", underlyingSecurityID.SecurityAltID, True)
                        AddTag(message, "459", underlyingSecurityID.SecurityAltIDSource, True)
                    Next
                    ' The rest of the underlying block resumes after the nested alternate-ID
                    ' entries. These fields follow the nested group inside the same outer entry. A
                    ' reader therefore has to know which tags belong to 457 entries to see where
                    ' those entries end, and moving 458 or 459 below this point would change the
                    ' parse.
                    AddTag(message, "463", underlying.UnderlyingCFICode, True)
                    AddTag(message, "763", underlying.UnderlyingSecuritySubType, True)
                    AddTag(message, "307", underlying.UnderlyingSecurityDes, True)
                    AddTag(message, "308", underlying.UnderlyingSecurityExchange, True)
                    AddTag(message, "542", underlying.UnderlyingMaturitDate, True)
                    AddTag(message, "9086", underlying.ScreenLastTradeDate, True)
                    AddTag(message, "435", underlying.UnderlyingCouponRate, True)
                    AddTag(message, "436", underlying.UnderlyingContractMultiplier, True)
                    ' The date, rate and factor fields here are all read from the same loop item.
                    ' Every value in one block therefore describes one element of
                    ' Symbol.Underlyings. Nothing in this block falls back to a Symbol-level value
                    ' when an underlying lacks one.
                    AddTag(message, "2041", underlying.UnderlyingDatedDate, True)
                    AddTag(message, "2042", underlying.UnderlyingInterestAccrualDate, True)
                    AddTag(message, "242", underlying.UnderlyingIssueDate, True)
                    AddTag(message, "245", underlying.UnderlyingRepurchaseRate, True)
                    AddTag(message, "246", underlying.UnderlyingFactor, True)
                    AddTag(message, "256", underlying.UnderlyingCreditRating, True)
                    AddTag(message, "595", underlying.UnderlyingInstrRegistry, True)
                    AddTag(message, "916", underlying.StartDate, True)
                    AddTag(message, "917", underlying.EndDate, True)
                    AddTag(message, "998", underlying.UnderlyingUnitOfMeasure, True)
                    ' Put or call and strike are written per underlying. Underlyings with and
                    ' without option details can share one message, each block carrying its own
                    ' values.
                    AddTag(message, "315", underlying.UnderlyingPutOrCall, True)
                    AddTag(message, "316", underlying.UnderlyingStrikePrice, True)
                    AddTag(message, "326", underlying.SecurityTradingStatus, True)
                    AddTag(message, "318", underlying.UnderlyingCurrency, True)
                    AddTag(message, "1039", underlying.UnderlyingSettlMethod, True)
                    AddTag(message, "1304", underlying.StrikeExerciseStyle, True)
                    ' From 9014 onward the block becomes a long run of numbered venue tags written
                    ' strictly in the listed order, which is not numeric. Because the layout is
                    ' positional, any new field must be inserted at a chosen point rather than
                    ' sorted in by number.
                    AddTag(message, "9014", underlying.IncrementQty, True)
                    AddTag(message, "9013", underlying.IncrementPrice, True)
                    AddTag(message, "9015", underlying.MinPrice, True)
                    AddTag(message, "9016", underlying.MaxPrice, True)
                    AddTag(message, "9040", underlying.OffExchangeIncrementPrice, True)
                    AddTag(message, "9133", underlying.ScreenTickValue, True)
                    AddTag(message, "9134", underlying.BlockTickValue, True)
                    AddTag(message, "9041", underlying.OffExchangeIncrementQty, True)
                    AddTag(message, "9017", underlying.LotSize, True)
                    AddTag(message, "9087", underlying.ContractSize, True)
                    AddTag(message, "9062", underlying.ProductName, True)
                    AddTag(message, "9063", underlying.ProductDescr, True)
                    AddTag(message, "9083", underlying.NumOfDecimalPrice, True)
                    AddTag(message, "9084", underlying.NumOfDecimalQty, True)
                    AddTag(message, "9085", underlying.Granularity, True)
                    AddTag(message, "9030", underlying.BaseNumLots, True)
                    AddTag(message, "9032", underlying.TickValue, True)
                    AddTag(message, "9132", underlying.LegacyTickValue, True)
                    AddTag(message, "9061", underlying.ProductId, True)
                    AddTag(message, "9025", underlying.Clearable, True)
                    AddTag(message, "9026", underlying.HedgeProductID, True)
                    AddTag(message, "9027", underlying.HedgeMarketID, True)
                    AddTag(message, "9033", underlying.HedgeOnly, True)
                    AddTag(message, "9042", underlying.HomeExchange, True)
                    AddTag(message, "9043", underlying.IsDividendAdjusted, True)
                    AddTag(message, "9091", underlying.ClearedAlias, True)
                    AddTag(message, "9092", underlying.Denominator, True)
                    AddTag(message, "9093", underlying.InitialMargin, True)
                    AddTag(message, "9095", underlying.ProductType, True)
                    AddTag(message, "9002", underlying.ImpliedType, True)
                    AddTag(message, "9004", underlying.PrimaryLegSymbol, True)
                    AddTag(message, "9005", underlying.SecondaryLegSymbol, True)
                    AddTag(message, "9100", underlying.PriceDenomination, True)
                    AddTag(message, "9101", underlying.PriceUnit, True)
                    AddTag(message, "9185", underlying.NumOfDecimalsStrikePrice, True)
                    AddTag(message, "9022", underlying.NumOfCycles, True)
                    AddTag(message, "9024", underlying.LotSizeMultiplier, True)
                    ' Strip fields 9200 to 9202 are followed by the flags 9203 to 9205. Then 9215
                    ' and 9216 sit before 9206, which is another sign that numeric order is not
                    ' the rule here. Keep the existing sequence when editing.
                    AddTag(message, "9200", underlying.StripType, True)
                    AddTag(message, "9201", underlying.StripID, True)
                    AddTag(message, "9202", underlying.StripName, True)
                    AddTag(message, "9203", underlying.BlockOnly, True)
                    AddTag(message, "9204", underlying.FlexAllowed, True)
                    AddTag(message, "9205", underlying.GTAllowed, True)
                    AddTag(message, "9215", underlying.MiFIDRegulatedMarket, True)
                    AddTag(message, "9216", underlying.AONAllowed, True)
                    AddTag(message, "9206", underlying.FlexStrikeAllowed, True)
                    AddTag(message, "9300", underlying.HubID, True)
                    AddTag(message, "9301", underlying.HubName, True)
                    AddTag(message, "9302", underlying.HubAlias, True)
                    AddTag(message, "9303", underlying.PhysicalCode, True)
                    AddTag(message, "9400", underlying.IncrementStrike, True)
                    AddTag(message, "9401", underlying.MinStrike, True)
                    AddTag(message, "9402", underlying.MaxStrike, True)
                    ' The 990x amounts, rates and dates come from the underlying item like
                    ' everything else in the block. 9034 follows them directly, before the
                    ' block-detail group opens.
                    AddTag(message, "9900", underlying.UnderlyingAccruedPremiumAmt, True)
                    AddTag(message, "9901", underlying.UnderlyingEventPaymentAmt, True)
                    AddTag(message, "9902", underlying.UnderlyingAlignmentInterestRate, True)
                    AddTag(message, "9903", underlying.UnderlyingRepurchaseDate, True)
                    AddTag(message, "9904", underlying.UnderlyingInterpolationFactor, True)
                    AddTag(message, "9034", underlying.OverrideBlockMin, True)
                    ' A third group, block details, is nested inside each underlying. Tag 9070
                    ' carries this underlying's BlockDetails.Count, is passed with True and is
                    ' written even when zero. An underlying with two block-detail items, for
                    ' example, yields 9070 with 2, then 9071, 9072 and 9073 twice, each entry led
                    ' by 9071.
                    AddTag(message, "9070", underlying.BlockDetails.Count, True)
                    For Each undblockdetails In underlying.BlockDetails
                        AddTag(message, "9071", undblockdetails.BlockDetailsBlockType, True)
                        AddTag(message, "9072", undblockdetails.BlockDetailsTradeType, True)
                        AddTag(message, "9073", undblockdetails.BlockDetailsMinQty, True)
                    Next
                    ' Fields after the block-detail entries still belong to the same underlying
                    ' block. Tag 9425 is the last tag for each underlying. After it the next
                    ' iteration starts again with 311, or the loop ends and the ICE body is
                    ' complete.
                    AddTag(message, "9217", underlying.TestMarketIndicator, True)
                    AddTag(message, "9049", underlying.UDSAllowed, True)
                    AddTag(message, "9069", underlying.RefSprdProductID, True)
                    AddTag(message, "9074", underlying.MarketTransparencyType, True)
                    AddTag(message, "9075", underlying.ProductGroup, True)
                    AddTag(message, "9425", underlying.NonCommoditizedMarket, True)
                Next

            ' Every AddTag call in this branch passes False except the 323 response type. The body
            ' opens with the report count and reference and limit prices from Symbol, then
            ' instrument identity and contract terms. It ends with a fixed sequence of six
            ' repeating groups whose counts are passed even when the collections are empty.
            Case FixMessageVersion.CME_FIXFAST
                AddTag(message, "911", Symbol.TotNumReports, False)
                AddTag(message, "1150", Symbol.TradingReferencePrice, False)
                AddTag(message, "731", Symbol.SettlPriceType, False)
                AddTag(message, "1149", Symbol.HighLimitPrice, False)
                AddTag(message, "1148", Symbol.LowLimitPrice, False)
                AddTag(message, "1151", Symbol.SecurityGroup, False)
                AddTag(message, "1180", Symbol.ApplID, False)
                AddTag(message, "9779", Symbol.UserDefinedInstrument, False)
                ' Here 55 precedes 48, the reverse of the ICE branch. SecurityIDSource 22 and
                ' exchange 207 follow the ID directly.
                AddTag(message, "55", Symbol.Symbol, False)
                AddTag(message, "107", Symbol.SecurityDesc, False)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, False)
                AddTag(message, "207", Symbol.SecurityExchange, False)
                AddTag(message, "461", Symbol.CFICode, False)
                AddTag(message, "462", Symbol.UnderlyingProduct, False)
                AddTag(message, "827", Symbol.ExpirationCycle, False)
                AddTag(message, "1147", Symbol.UnitOfMeasureQty, False)
                AddTag(message, "202", Symbol.StrikePrice, False)
                AddTag(message, "947", Symbol.StrikeCurrency, False)
                AddTag(message, "562", Symbol.MinTradeVol, False)
                AddTag(message, "1140", Symbol.MaxTradeVol, False)
                AddTag(message, "15", Symbol.Currency, False)
                AddTag(message, "120", Symbol.SettlCurrency, False)
                AddTag(message, "1142", Symbol.MatchAlgorithm, False)
                AddTag(message, "762", Symbol.SecuritySubType, False)
                AddTag(message, "1143", Symbol.MaxPriceVariation, False)
                ' Only the first market segment is written, and only two of its fields. The Count
                ' check guards the index, so an empty MarketSegments list does not throw, and in
                ' that case neither 1144 nor 1300 appears. With three segments, for example, the
                ' values at index 0 are written and the other two segments are ignored.
                If Symbol.MarketSegments.Count > 0 Then
                    Dim firstMarketSegment = Symbol.MarketSegments(0)
                    AddTag(message, "1144", firstMarketSegment.ImpliedMarketIndicator, False)
                    AddTag(message, "1300", firstMarketSegment.MarketSegmentID, False)
                End If
                ' Maturity, tick size and its amount, display factor and price ratio follow the
                ' segment fields as plain Symbol values, none inside a group.
                AddTag(message, "200", Symbol.MaturityMonthYear, False)
                AddTag(message, "969", Symbol.MinPriceIncrement, False)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, False)
                AddTag(message, "9787", Symbol.DisplayFactor, False)
                AddTag(message, "9850", Symbol.MinCabPrice, False)
                AddTag(message, "5770", Symbol.PriceRatio, False)
                AddTag(message, "1435", Symbol.ContractMultiplierUnit, False)
                AddTag(message, "1439", Symbol.FlowScheduleType, False)
                AddTag(message, "231", Symbol.ContractMultiplier, False)
                AddTag(message, "996", Symbol.UnitofMeasure, False)
                ' The decay, original size, reference date, open interest and cleared volume
                ' values are all Symbol properties and are passed with False like their
                ' neighbours.
                AddTag(message, "5818", Symbol.DecayQuantity, False)
                AddTag(message, "5819", Symbol.DecayStartDate, False)
                AddTag(message, "5849", Symbol.OriginalContractSize, False)
                AddTag(message, "5796", Symbol.TradingReferenceDate, False)
                AddTag(message, "5792", Symbol.OpenInterestQty, False)
                AddTag(message, "5791", Symbol.ClearedVolume, False)
                AddTag(message, "980", Symbol.SecurityUpdateAction, False)
                ' LastUpdateTime is read from the message rather than from Symbol. The 323 on the
                ' next line is the only call in this branch passed with True.
                AddTag(message, "779", LastUpdateTime, False)
                AddTag(message, "323", SecurityResponseType, True)
                ' This is the events group. Tag 864 carries the count, then each event contributes
                ' 865, 866 and 1145 in that order, led by 865. With an empty Events collection
                ' only the count reaches AddTag.
                AddTag(message, "864", Symbol.Events.Count, False)
                For Each evnt In Symbol.Events
                    AddTag(message, "865", evnt.EventType, False)
                    AddTag(message, "866", evnt.EventDate, False)
                    AddTag(message, "1145", evnt.EventTime, False)
                Next
                ' Each feed-type entry is 1022 followed by 264 from the same item. The groups in
                ' this branch come in a fixed order: events, feed types, underlyings, attributes,
                ' legs, lot types and alternate IDs. Each group is closed before the next count is
                ' written.
                AddTag(message, "1141", Symbol.FeedTypes.Count, False)
                For Each feedType In Symbol.FeedTypes
                    AddTag(message, "1022", feedType.MDFeedType, False)
                    AddTag(message, "264", feedType.MarketDepth, False)
                Next
                ' Unlike the ICE branch, each underlying here carries only three fields, all
                ' passed with False. The same Underlyings collection therefore produces much
                ' shorter blocks depending on the version.
                AddTag(message, "711", Symbol.Underlyings.Count, False)
                For Each underlying In Symbol.Underlyings
                    AddTag(message, "311", underlying.UnderlyingSymbol, False)
                    AddTag(message, "309", underlying.UnderlyingSecurityID, False)
                    AddTag(message, "305", underlying.UnderlyingSecurityIDSource, False)
                Next
                ' Instrument attributes are written as a count under 870, then one 871 type and
                ' 872 value pair per item in collection order.
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                ' Legs are written as a 555 count and then, for each leg, sixteen fields starting
                ' with 600. A two-leg spread, for example, yields 555 with 2 followed by two
                ' blocks running from 600 to 620. Each leg's ratio, side and prices stay with that
                ' leg because every value is read from the same loop variable.
                AddTag(message, "555", Symbol.Legs.Count, False)
                For Each leg In Symbol.Legs
                    AddTag(message, "600", leg.LegSymbol, False)
                    AddTag(message, "623", leg.LegRatioQty, False)
                    AddTag(message, "624", leg.LegSide, False)
                    AddTag(message, "608", leg.LegCFICode, False)
                    AddTag(message, "764", leg.LegSecuritySubType, False)
                    AddTag(message, "602", leg.LegSecurityID, False)
                    AddTag(message, "603", leg.LegSecurityIDSource, False)
                    AddTag(message, "556", leg.LegCurrency, False)
                    AddTag(message, "610", leg.LegMaturityMonthYear, False)
                    AddTag(message, "612", leg.LegStrikePrice, False)
                    AddTag(message, "942", leg.LegStrikeCurrency, False)
                    AddTag(message, "566", leg.LegPrice, False)
                    AddTag(message, "1017", leg.LegOptionDelta, False)
                    AddTag(message, "616", leg.LegSecurityExchange, False)
                    AddTag(message, "5795", leg.LegSecurityGroup, False)
                    AddTag(message, "620", leg.LegSecurityDesc, False)
                Next
                ' Lot types are written as a 1234 count, then 1093 and 1231 for each item, 1093
                ' first.
                AddTag(message, "1234", Symbol.LotTypes.Count, False)
                For Each lotType In Symbol.LotTypes
                    AddTag(message, "1093", lotType.LotType, False)
                    AddTag(message, "1231", lotType.MinLotSize, False)
                Next
                ' Alternate security IDs close the CME_FIXFAST body. Here 454 is passed even when
                ' the list is empty, whereas the T4 and Eurex branches write 454 only when at
                ' least one ID exists.
                AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                For Each altID In Symbol.SecurityAltIDs
                    AddTag(message, "455", altID.SecurityAltID, False)
                    AddTag(message, "456", altID.SecurityAltIDSource, False)
                Next

            ' Instrument fields from Symbol are interleaved with message-level fields. The 320,
            ' 322 and 323 values come from request and response properties and sit between 200 and
            ' 461. The tag order therefore follows neither numeric order nor the source of the
            ' values.
            Case FixMessageVersion.CME
                AddTag(message, "15", Symbol.Currency, True) 'CME MTV
                AddTag(message, "22", Symbol.SecurityIDSource, True) 'CME MTV 
                AddTag(message, "48", Symbol.SecurityID, True) 'CME MTV
                AddTag(message, "58", Symbol.Text, True) 'CME MTV
                AddTag(message, "107", Symbol.SecurityDesc, True) 'CME MTV
                AddTag(message, "200", Symbol.MaturityMonthYear, True) 'CME MTV
                ' These three identifiers pass False, while the Symbol fields around them pass
                ' True. Swapping their flags would change this branch's output independently of
                ' the other versions.
                AddTag(message, "320", SecurityReqID, False)
                AddTag(message, "322", SecurityResponseID, False)
                AddTag(message, "323", SecurityResponseType, False)
                AddTag(message, "461", Symbol.CFICode, True) 'CME MTV
                AddTag(message, "762", Symbol.SecuritySubType, True) 'CME MTV
                AddTag(message, "55", Symbol.Symbol, True) 'CME MTV
                AddTag(message, "827", Symbol.ExpirationCycle, True) 'CME MTV
                ' ManualOrderIndicator, Memo and AutoQuoteRequest are properties of the message
                ' object, not of Symbol. They must be set on this message before the bytes are
                ' built, or AddTag receives whatever they hold by default.
                AddTag(message, "1028", ManualOrderIndicator, False)
                AddTag(message, "5149", Memo, True)
                AddTag(message, "9776", AutoQuoteRequest, False)
                ' The legs count is passed unconditionally. Within each leg, 600 leads the entry
                ' and is passed with False, while most other leg fields pass True; 620 and 624 are
                ' the only other False calls in the loop.
                AddTag(message, "555", Symbol.Legs.Count, False)
                For Each leg In Symbol.Legs
                    AddTag(message, "600", leg.LegSymbol, False) 'CME MTV
                    AddTag(message, "602", leg.LegSecurityID, True) 'CME MTV
                    AddTag(message, "603", leg.LegSecurityIDSource, True) 'CME MTV
                    AddTag(message, "608", leg.LegCFICode, True)
                    AddTag(message, "610", leg.LegMaturityMonthYear, True) 'CME MTV
                    AddTag(message, "612", leg.LegStrikePrice, True)
                    AddTag(message, "620", leg.LegSecurityDesc, False)
                    AddTag(message, "623", leg.LegRatioQty, True) 'CME MTV
                    AddTag(message, "624", leg.LegSide, False)
                    AddTag(message, "566", leg.LegPrice, True) 'CME MTV
                    AddTag(message, "942", leg.LegStrikeCurrency, True) 'CME MTV
                    AddTag(message, "1017", leg.LegOptionDelta, True) 'CME MTV
                Next

            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(message, "320", SecurityReqID, False)
                AddTag(message, "323", SecurityResponseType, True)
                AddTag(message, "55", Symbol.Symbol, False)
                AddTag(message, "48", Symbol.SecurityID, False)
                ' Product, SecurityType, maturity date, strike, tick size and unit are read
                ' directly from Symbol. So are the payout type and cap and floor prices below
                ' them. None of these values is checked before it reaches AddTag.
                AddTag(message, "460", Symbol.Product, False)
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "541", Symbol.MaturityDate, False)
                AddTag(message, "202", Symbol.StrikePrice, False)
                AddTag(message, "969", Symbol.MinPriceIncrement, False)
                AddTag(message, "996", Symbol.UnitofMeasure, False)
                AddTag(message, "1482", Symbol.OptPayoutType, False)
                AddTag(message, "1199", Symbol.CapPrice, False)
                AddTag(message, "1200", Symbol.FloorPrice, False)
                AddTag(message, "107", Symbol.SecurityDesc, False)
                ' Instrument attributes are written with their count even when empty, before the
                ' underlyings group opens.
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                ' Each underlying entry is led by 311 and carries its maturity month-year on 313,
                ' followed by two nested groups belonging to that same underlying.
                AddTag(message, "711", Symbol.Underlyings.Count, False)
                For Each underlying In Symbol.Underlyings
                    AddTag(message, "311", underlying.UnderlyingSymbol, False)
                    AddTag(message, "313", underlying.UnderlyingMaturityMonthYear, False)
                    ' The stipulations group is written only when this underlying has at least one
                    ' stip, so an underlying with none contributes no 887 at all. The alternate-ID
                    ' group below has no such check. For that same underlying, 457 is still passed
                    ' with a count of 0, so the two nested groups are treated differently.
                    If underlying.UnderlyingStips.Count > 0 Then
                        AddTag(message, "887", underlying.UnderlyingStips.Count, False)
                        ' Each stipulation contributes an 888 type and an 889 value from the same
                        ' item, with 888 first so that it delimits the entries.
                        For Each underlyingStip In underlying.UnderlyingStips
                            AddTag(message, "888", underlyingStip.UnderlyingStipType, False)
                            AddTag(message, "889", underlyingStip.UnderlyingStipValue, False)
                        Next
                    End If
                    ' The alternate-ID count and its 458 and 459 pairs come from the current
                    ' underlying only, and all are passed with False.
                    AddTag(message, "457", underlying.UnderlyingSecurityAltID.Count, False)
                    For Each underlyingSecurityID In underlying.UnderlyingSecurityAltID
                        AddTag(message, "458", underlyingSecurityID.SecurityAltID, False)
                        AddTag(message, "459", underlyingSecurityID.SecurityAltIDSource, False)
                    Next
                Next
                ' Currency is written after the underlying loop closes. It therefore sits at
                ' message level rather than inside the last underlying's block, and moving it into
                ' the loop would repeat it for each underlying.
                AddTag(message, "15", Symbol.Currency, False)

            ' Among the top-level calls only 323, 58, 393 and 146 pass True. All instrument fields
            ' and every field inside the underlying loop pass False.
            Case FixMessageVersion.CBOE
                AddTag(message, "320", SecurityReqID, False)
                AddTag(message, "322", SecurityResponseID, False)
                AddTag(message, "323", SecurityResponseType, True)
                AddTag(message, "55", Symbol.Symbol, False)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, False)
                AddTag(message, "167", Symbol.SecurityType, False)
                ' Maturity month-year, maturity day, put or call and strike describe one series at
                ' Symbol level. The loop below repeats the same kinds of fields under 313, 314,
                ' 315 and 316 for each underlying item.
                AddTag(message, "200", Symbol.MaturityMonthYear, False)
                AddTag(message, "205", Symbol.MaturityDay, False)
                AddTag(message, "201", Symbol.PutOrCall, False)
                AddTag(message, "202", Symbol.StrikePrice, False)
                AddTag(message, "207", Symbol.SecurityExchange, False)
                AddTag(message, "107", Symbol.SecurityDesc, False)
                AddTag(message, "336", Symbol.TradingSessionID, False)
                AddTag(message, "58", Symbol.Text, True)
                AddTag(message, "393", Symbol.TotalNumSecurities, True)
                ' The 146 value comes from the message's NoRelatdSym property rather than from any
                ' collection count. The loop after it writes one block for each Symbol.Underlyings
                ' item, starting with 311. The caller sets the property and the collection
                ' separately.
                AddTag(message, "146", NoRelatdSym, True)
                For Each underlying In Symbol.Underlyings
                    AddTag(message, "311", underlying.UnderlyingSymbol, False)
                    AddTag(message, "309", underlying.UnderlyingSecurityID, False)
                    AddTag(message, "305", underlying.UnderlyingSecurityIDSource, False)
                    AddTag(message, "310", underlying.UnderlyingSecurityType, False)
                    AddTag(message, "313", underlying.UnderlyingMaturityMonthYear, False)
                    AddTag(message, "314", underlying.UnderlyingMaturityDay, False)
                    AddTag(message, "315", underlying.UnderlyingPutOrCall, False)
                    AddTag(message, "316", underlying.UnderlyingStrikePrice, False)
                    AddTag(message, "308", underlying.UnderlyingSecurityExchange, False)
                    AddTag(message, "307", underlying.UnderlyingSecurityDes, False)
                    ' Each underlying block also carries a ratio, a side on tag 54 and the 20010
                    ' trading-group value. Ratio and direction are therefore held per underlying
                    ' rather than once per message.
                    AddTag(message, "319", underlying.RatioQty, False)
                    AddTag(message, "436", underlying.UnderlyingContractMultiplier, False)
                    AddTag(message, "54", underlying.Side, False)
                    AddTag(message, "20010", underlying.TradingGroupInfo, False)
                Next
                'end of repeating group
                AddTag(message, "9365", Symbol.PremPriceTickBreakPoint, False)
                ' The premium-price tick fields, with 9365 just before them, are written after the
                ' underlying blocks. They are emitted once per message rather than once per
                ' underlying.
                AddTag(message, "9366", Symbol.PremPriceTickAbove, False)
                AddTag(message, "9367", Symbol.PremPriceTickBelow, False)

            ' This is the shortest body. It holds the request ID, then ReturnCode and
            ' RejectReasonCode from the message, the text, and the security identity; only 320
            ' passes False.
            Case FixMessageVersion.LiffeUTP
                AddTag(message, "320", SecurityReqID, False)
                AddTag(message, "5555", ReturnCode, True)
                AddTag(message, "9466", RejectReasonCode, True)
                AddTag(message, "58", Symbol.Text, True)
                ' SecurityIDSource 22 is written before SecurityID 48 here, while most other
                ' branches write 48 first. The order belongs to this branch alone.
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                AddTag(message, "48", Symbol.SecurityID, True)

            ' Six timing fields from the message object open the body, all passed with True. They
            ' come before the request ID and the security identity, which pass False, and
            ' ErrorCode closes the body. Apart from SecurityID and SecurityIDSource, nothing in
            ' this branch reads Symbol.
            Case FixMessageVersion.EuronextOptiq
                AddTag(message, "21005", ClientMessageSendingTime, True)
                AddTag(message, "5979", OEGINFromMember, True)
                AddTag(message, "7764", OEGOUTToME, True)
                AddTag(message, "21002", BookINTime, True)
                AddTag(message, "21003", BookOUTTime, True)
                AddTag(message, "7765", OEGINFromME, True)
                AddTag(message, "320", SecurityReqID, False)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, False)
                AddTag(message, "9955", ErrorCode, True)

            ' Request and response properties lead and pass False, followed by Symbol fields that
            ' mostly pass True. SupportedOrderTypes on tag 40 is the one message-level property
            ' inside the instrument section.
            Case FixMessageVersion.T4
                AddTag(message, "320", SecurityReqID, False)
                AddTag(message, "322", SecurityResponseID, False)
                AddTag(message, "323", SecurityResponseType, False)
                AddTag(message, "911", Symbol.TotNumReports, True)
                AddTag(message, "55", Symbol.Symbol, False)
                AddTag(message, "107", Symbol.SecurityDesc, False)
                AddTag(message, "48", Symbol.SecurityID, True)
                AddTag(message, "40", SupportedOrderTypes, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "205", Symbol.MaturityDay, True)
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                AddTag(message, "15", Symbol.Currency, True)
                ' Tick size, minimum cabinet price, tick rule, display format, increment amount
                ' and price ratio come from Symbol. All pass True and are written before any
                ' group.
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "9850", Symbol.MinCabPrice, True)
                AddTag(message, "6350", Symbol.TickRule, True)
                AddTag(message, "9800", Symbol.PriceDisplayFormat, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "5770", Symbol.PriceRatio, True)
                ' Unlike CME_FIXFAST, this branch writes the events, legs and alternate-ID groups
                ' only when they are non-empty. An instrument with no events, for example, omits
                ' 864 entirely. Each event entry is 865, 866 and 1145, led by 865.
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, True)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                        AddTag(message, "1145", evnt.EventTime, True)
                    Next
                End If
                ' The 555 count and each leg's eleven fields all pass True. Each leg is led by 600
                ' and also carries 609 and 1358, which the CME leg layouts do not write.
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, True) 'CME MTV
                        AddTag(message, "623", leg.LegRatioQty, True) 'CME MTV
                        AddTag(message, "624", leg.LegSide, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "602", leg.LegSecurityID, True) 'CME MTV
                        AddTag(message, "556", leg.LegCurrency, True)
                        AddTag(message, "610", leg.LegMaturityMonthYear, True) 'CME MTV
                        AddTag(message, "612", leg.LegStrikePrice, True)
                        AddTag(message, "1358", leg.LegPutOrCall, True)
                        AddTag(message, "616", leg.LegSecurityExchange, True)
                        AddTag(message, "620", leg.LegSecurityDesc, True)
                    Next
                End If
                ' Alternate IDs close the T4 body. Here 454, 455 and 456 all pass False, unlike
                ' the counts and leg fields just above them.
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, False)
                        AddTag(message, "456", altid.SecurityAltIDSource, False)
                    Next
                End If

            ' This is the oldest Eurex reference-data layout. It opens with the update action,
            ' limit prices and security ID, then the message-level 779, 322 and 28614. Almost
            ' every call passes True; the exceptions are 48, the 454 and 864 counts, leg fields
            ' 602 and 624, segment 1300 and the nested 28805 and 28806. Every repeating group here
            ' is written only when non-empty.
            Case FixMessageVersion.EurexRDI
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "1148", Symbol.LowLimitPrice, True)
                AddTag(message, "1149", Symbol.HighLimitPrice, True)
                ' Tag 48 is passed with False while its neighbours pass True. Every Eurex branch
                ' below follows the same pattern, so changing the flag here alone would make this
                ' version differ from the rest.
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "779", LastUpdateTime, True)
                AddTag(message, "322", SecurityResponseID, True)
                ' NumberOfSecurities, LastUpdateTime and SecurityResponseID are message
                ' properties, while the fields around them come from Symbol.
                AddTag(message, "28614", NumberOfSecurities, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                ' Alternate IDs are written only when present. The count passes False while each
                ' 455 and 456 pair passes True.
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                ' In this branch and in EurexRDI25, strike and price precision use tags 28836 and
                ' 28835 and the generation number uses 25100. Later Eurex branches write the same
                ' properties under 2577, 2576 and 25034 instead.
                AddTag(message, "28836", Symbol.StrikePricePrecision, True)
                AddTag(message, "28835", Symbol.PricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "28832", Symbol.OrigStrikePrice, True)
                AddTag(message, "25100", Symbol.ContractGenerationNumber, True)
                AddTag(message, "28838", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "28837", Symbol.BlockTradeEligibilityIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "28834", Symbol.SettlSubMethod, True)
                ' Events are written only if any exist, each as an 865 and 866 pair. Unlike the T4
                ' branch, no 1145 time is added.
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                ' TransactTime is a message property. It is written between the events group and
                ' the description, so it stays at message level rather than inside any group.
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                ' Each leg entry here begins with 602, the security ID, and carries six more
                ' fields. A FIX reader takes the first field as the entry delimiter, so this
                ' layout differs materially from EurexRDI25, whose legs begin with 600.
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "566", leg.LegPrice, True)
                        AddTag(message, "600", leg.LegSymbol, True)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "609", leg.LegSecurityType, True)
                    Next
                End If
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                ' From 965 onward the values are message properties rather than Symbol fields:
                ' status, open interest and settlement and closing prices. In EurexRDI40 and
                ' newer, 965 reads Symbol.SecurityStatus instead.
                AddTag(message, "965", SecurityStatus, True)
                AddTag(message, "28816", PrevAdjustedOpenInterest, True)
                AddTag(message, "28817", PrevUnadjustedOpenInterest, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "28818", PrevSettlPx, True)
                AddTag(message, "140", PrevClosePx, True)
                ' The 1310 count passes True, then each segment writes 1300, 1144 and 1377, plus a
                ' nested price-range-rule group only when the segment has rules. Take two
                ' segments, the first with two rules and the second with none. The output is
                ' 1310=2, then 1300, 1144, 1377, 28805=2, 28806, 28806, then 1300, 1144, 1377 with
                ' no 28805.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "28805", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "28806", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                    Next
                End If

            ' This matches the EurexRDI layout tag for tag except inside the legs loop. There 600
            ' is written first and passes False, instead of coming fourth with True. The other
            ' groups, the flags and the message-level fields are unchanged.
            Case FixMessageVersion.EurexRDI25
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "1148", Symbol.LowLimitPrice, True)
                AddTag(message, "1149", Symbol.HighLimitPrice, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "779", LastUpdateTime, True)
                AddTag(message, "322", SecurityResponseID, True)
                AddTag(message, "28614", NumberOfSecurities, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "28836", Symbol.StrikePricePrecision, True)
                AddTag(message, "28835", Symbol.PricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "28832", Symbol.OrigStrikePrice, True)
                AddTag(message, "25100", Symbol.ContractGenerationNumber, True)
                AddTag(message, "28838", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "28837", Symbol.BlockTradeEligibilityIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "28834", Symbol.SettlSubMethod, True)
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        ' Here 600 leads each leg entry and 602 follows it, so a reader splits leg
                        ' entries on 600 for this version.
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "566", leg.LegPrice, True)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "609", leg.LegSecurityType, True)
                    Next
                End If
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "965", SecurityStatus, True)
                AddTag(message, "28816", PrevAdjustedOpenInterest, True)
                AddTag(message, "28817", PrevUnadjustedOpenInterest, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "28818", PrevSettlPx, True)
                AddTag(message, "140", PrevClosePx, True)
                ' The segment group matches EurexRDI, including the nested 28805 count and 28806
                ' entries written only when a segment has price range rules.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "28805", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "28806", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                    Next
                End If

            ' This is a reshaped layout. The limit prices and the 779, 322 and 28614 fields are
            ' gone, SecurityStatus now comes from Symbol, and the precision and generation tags
            ' move to 2577, 2576 and 25034. New groups for instrument parties and instrument
            ' attributes appear. Every group except attributes is written only when non-empty.
            Case FixMessageVersion.EurexRDI40
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                ' SecurityType and SecurityStatus pass False here, though the older Eurex layouts
                ' passed True for these tags.
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                ' CFICode 461 appears in the Eurex reference-data layouts from this version
                ' onward, between the exchange and the subtype.
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                ' In this branch 2577 and 2576 are written side by side. In EurexRDI50 and later,
                ' 2576 moves down to just before the tick size.
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "2575", Symbol.BlockTradeEligibilityIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                ' PriorSettlPrice is the only message-level property left in the instrument
                ' section of this layout. Symbol 55 follows it directly, just before the legs.
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "55", Symbol.Symbol, True)
                ' Legs begin with 600 and then 602, both passed with False, and continue with 603,
                ' 609, 624, 623 and 566. The newer Eurex reference-data branches keep this exact
                ' leg order.
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                ' Transaction time, tick table ID and settlement currency come after the legs and
                ' before the parties group. TransactTime is the message's value, and the other two
                ' come from Symbol.
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                ' Instrument parties are written only when present. Each entry is 1019, 1050, 1051
                ' and 2378 in that order, led by 1019, and only the role qualifier passes True.
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                ' Instrument attributes are written with their count even when empty, unlike the
                ' guarded groups around them. A symbol with no attributes still sends 870 to
                ' AddTag with 0.
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                ' MinPriceIncrementClearing is new in this layout and sits between the tick size
                ' and the increment amount.
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                ' Each segment now also carries 423 and 28876, plus two nested groups that are
                ' each written only when non-empty. These are quote size rules, with 2558 followed
                ' by 647 and 648 per rule, and price range rules, with 2550 followed by 2556 per
                ' rule. The price-range tags differ from the 28805 and 28806 used by the older
                ' layouts.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                    Next
                End If

            ' This builds on the EurexRDI40 layout. Tag 2575 is dropped, Currency 15 is added
            ' after TransactTime, and 2576 moves from beside 2577 to just before the tick size.
            ' Each market segment also gains 28878 and a fixed trailing set of 1309, 336 and 625.
            Case FixMessageVersion.EurexRDI50
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                ' The low exercise price indicator is followed directly by the valuation method
                ' here, with no 2575 between them.
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "55", Symbol.Symbol, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                AddTag(message, "60", TransactTime, True)
                ' Currency 15 appears in the Eurex reference-data layouts from here on, between
                ' TransactTime and the tick table ID.
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                ' PricePrecision is written after the events here, not beside StrikePricePrecision
                ' as in EurexRDI40.
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        ' Each segment ends with tag 1309 carrying the literal string "1", then
                        ' 336 and 625 read from Symbol rather than from the segment. With two
                        ' segments, for example, both receive identical 336 and 625 values,
                        ' because these calls do not use the loop variable.
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If

            ' Three versions share this body. Compared with EurexRDI50 it adds unit of measure,
            ' asset type and subtype, deposit type, issuer, issue date, round lot, minimum trade
            ' volume, the coupon fields and a tick-rule group. It also writes 541, 200 and 762 a
            ' second time after the pricing fields.
            Case FixMessageVersion.EurexRDI60,
                 FixMessageVersion.EurexRDI61,
                 FixMessageVersion.EurexRDI70
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "55", Symbol.Symbol, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                ' Tags 996, 1940 and 29831 follow the legs group and give the instrument's unit
                ' and asset classification from Symbol.
                AddTag(message, "996", Symbol.UnitofMeasure, True)
                AddTag(message, "1940", Symbol.AssetType, True)
                AddTag(message, "29831", Symbol.AssetSubType, True)
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                ' Deposit type, issuer, issue date, round lot and minimum trade volume form one
                ' run of Symbol values before the parties group.
                AddTag(message, "28890", Symbol.DepositType, True)
                AddTag(message, "106", Symbol.Issuer, True)
                AddTag(message, "225", Symbol.IssueDate, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                ' This 311 is Symbol.UnderlyingSymbol, a single value on the symbol itself rather
                ' than a field from the Underlyings collection. It is written once and outside any
                ' group.
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "223", Symbol.CouponRate, True)
                AddTag(message, "28895", Symbol.PreviousCouponPaymentDate, True)
                AddTag(message, "224", Symbol.CouponPaymentDate, True)
                AddTag(message, "1950", Symbol.CouponDayCount, True)
                AddTag(message, "1946", Symbol.CouponType, True)
                AddTag(message, "470", Symbol.CountryOfIssue, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "25170", Symbol.FlatIndicator, True)
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                ' Tick rules are written only when present, as a 1205 count and then 1787 and 828
                ' for each rule. The 1787 inside this group is the rule's own table ID, separate
                ' from Symbol.RefTickTableID written under the same tag earlier. Only its position
                ' after 1205 tells the two apart.
                If Symbol.TesTickRules.Count > 0 Then
                    AddTag(message, "1205", Symbol.TesTickRules.Count, False)
                    For Each tickRule In Symbol.TesTickRules
                        AddTag(message, "1787", tickRule.RefTickTableID, True)
                        AddTag(message, "828", tickRule.TrdType, True)
                    Next
                End If
                ' Price precision and the tick fields follow the groups, then 541, 200 and 762 are
                ' written again with the same Symbol values used at the top of this branch.
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    ' Segment entries follow the EurexRDI50 layout, including both guarded nested
                    ' rule groups and the trailing 1309, 336 and 625 set.
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        ' As in the other Eurex reference-data layouts, the literal "1" is
                        ' followed by the symbol-level session values, so every segment carries
                        ' the same pair.
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If

            ' This writes the EurexRDI60 sequence without the tick-rule group. Everything before
            ' and after that point matches, including the second set of 541, 200 and 762.
            Case FixMessageVersion.EurexRDI71
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "55", Symbol.Symbol, True)
                ' Legs use the 600-first order with 600, 602 and 624 passed as False, and the
                ' whole group is skipped when there are no legs.
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                AddTag(message, "996", Symbol.UnitofMeasure, True)
                AddTag(message, "1940", Symbol.AssetType, True)
                AddTag(message, "29831", Symbol.AssetSubType, True)
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                AddTag(message, "28890", Symbol.DepositType, True)
                AddTag(message, "106", Symbol.Issuer, True)
                AddTag(message, "225", Symbol.IssueDate, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                ' Coupon rate, coupon dates, day count, coupon type, country of issue and flat
                ' indicator are read straight from Symbol. None of them is inside a group.
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "223", Symbol.CouponRate, True)
                AddTag(message, "28895", Symbol.PreviousCouponPaymentDate, True)
                AddTag(message, "224", Symbol.CouponPaymentDate, True)
                AddTag(message, "1950", Symbol.CouponDayCount, True)
                AddTag(message, "1946", Symbol.CouponType, True)
                AddTag(message, "470", Symbol.CountryOfIssue, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "25170", Symbol.FlatIndicator, True)
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                ' The segments group matches the EurexRDI60 layout, with nested quote size and
                ' price range rules written only when present.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        ' Each segment again ends with the literal "1" and the symbol-level 336
                        ' and 625 values, taken from Symbol rather than from the loop variable.
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If

            ' Four versions share this body. It extends the EurexRDI71 layout with leg ratio
            ' multiplier 28900 and a block of contract date and cycle fields. It also adds the
            ' first underlying's segment and security identity, quoting start and end times,
            ' auction type, warrant type and cover indicator.
            Case FixMessageVersion.EurexRDI80,
                 FixMessageVersion.EurexRDI81,
                 FixMessageVersion.EurexRDI90,
                 FixMessageVersion.EurexRDI91
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                ' LegRatioMultiplier is a Symbol-level value, separate from each leg's 623 ratio
                ' written inside the legs loop.
                AddTag(message, "28900", Symbol.LegRatioMultiplier, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                ' Contract date, month-year, week, week-year, quarter, cycle type and display
                ' instruction are written one after another from Symbol, between the maturity
                ' fields and the strike.
                AddTag(message, "30866", Symbol.ContractDate, True)
                AddTag(message, "32340", Symbol.ContractMonthYear, True)
                AddTag(message, "25187", Symbol.ContractWeek, True)
                AddTag(message, "25188", Symbol.ContractWeekYear, True)
                AddTag(message, "25189", Symbol.ContractQuarter, True)
                AddTag(message, "30865", Symbol.ContractCycleType, True)
                AddTag(message, "25186", Symbol.ContractDisplayInstruction, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "55", Symbol.Symbol, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                ' Only the first element of Underlyings is used, and only when one exists. Its
                ' market segment ID, security ID and ID source go out as plain fields with no
                ' count tag. With two underlyings, for example, only item 0 is written; with none,
                ' all three tags are omitted.
                If Symbol.Underlyings.Count > 0 Then
                    AddTag(message, "31300", Symbol.Underlyings.Item(0).UnderlyingMarketSegmentID, False)
                    AddTag(message, "309", Symbol.Underlyings.Item(0).UnderlyingSecurityID, False)
                    AddTag(message, "305", Symbol.Underlyings.Item(0).UnderlyingSecurityIDSource, False)
                End If
                AddTag(message, "996", Symbol.UnitofMeasure, True)
                AddTag(message, "1940", Symbol.AssetType, True)
                AddTag(message, "29831", Symbol.AssetSubType, True)
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                AddTag(message, "28890", Symbol.DepositType, True)
                AddTag(message, "106", Symbol.Issuer, True)
                AddTag(message, "225", Symbol.IssueDate, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                ' The quoting window and auction type are new in this layout and sit between the
                ' minimum trade volume and the parties group.
                AddTag(message, "30341", Symbol.QuotingStartTime, True)
                AddTag(message, "30345", Symbol.QuotingEndTime, True)
                AddTag(message, "31803", Symbol.InstrumentAuctionType, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "223", Symbol.CouponRate, True)
                AddTag(message, "28895", Symbol.PreviousCouponPaymentDate, True)
                AddTag(message, "224", Symbol.CouponPaymentDate, True)
                AddTag(message, "1950", Symbol.CouponDayCount, True)
                AddTag(message, "1946", Symbol.CouponType, True)
                AddTag(message, "470", Symbol.CountryOfIssue, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "25170", Symbol.FlatIndicator, True)
                ' Warrant type and cover indicator extend the coupon block just before the
                ' attributes group.
                AddTag(message, "30762", Symbol.WarrantType, True)
                AddTag(message, "25200", Symbol.CoverIndicator, True)
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                ' The segments group matches EurexRDI71, including the trailing fixed "1" and the
                ' symbol-level session fields for each segment.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If

            ' Two versions share this body. Compared with EurexRDI80 it adds LastFragment 893, the
            ' identification-eligibility and primary flags, cycle subtype and frequency, a set of
            ' display fields and four volatility corridor fields. Week and week-year, 25187 and
            ' 25188, are no longer written.
            Case FixMessageVersion.EurexRDI100,
                 FixMessageVersion.EurexRDI101
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "28900", Symbol.LegRatioMultiplier, True)
                ' Tag 893 sits between the leg ratio multiplier and the maturity date and is read
                ' from Symbol like the fields around it.
                AddTag(message, "893", Symbol.LastFragment, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                ' The eligibility and primary flags come before the contract date fields. Cycle
                ' subtype 31865 and frequency 30867 follow the cycle type.
                AddTag(message, "25215", Symbol.ContractIdentificationEligibility, True)
                AddTag(message, "25216", Symbol.IsPrimary, True)
                AddTag(message, "30866", Symbol.ContractDate, True)
                AddTag(message, "32340", Symbol.ContractMonthYear, True)
                AddTag(message, "30865", Symbol.ContractCycleType, True)
                AddTag(message, "31865", Symbol.ContractCycleSubType, True)
                AddTag(message, "30867", Symbol.ContractFrequency, True)
                AddTag(message, "25186", Symbol.ContractDisplayInstruction, True)
                ' The display fields run from day, relative day and week to month, quarter,
                ' season, year and name, all from Symbol and in this fixed order.
                AddTag(message, "25210", Symbol.DisplayDay, True)
                AddTag(message, "25220", Symbol.DisplayRelativeDay, True)
                AddTag(message, "25212", Symbol.DisplayWeek, True)
                AddTag(message, "25211", Symbol.DisplayMonth, True)
                ' Tag 25189 now carries Symbol.DisplayQuarter, whereas the EurexRDI80 branch wrote
                ' Symbol.ContractQuarter under the same tag. The tag number alone does not show
                ' which property feeds it in a given version.
                AddTag(message, "25189", Symbol.DisplayQuarter, True)
                AddTag(message, "25214", Symbol.DisplaySeason, True)
                AddTag(message, "25213", Symbol.DisplayYear, True)
                AddTag(message, "28791", Symbol.DisplayName, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "55", Symbol.Symbol, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                ' As in EurexRDI80, only the first underlying's three identifiers are written, and
                ' only when the collection is non-empty.
                If Symbol.Underlyings.Count > 0 Then
                    AddTag(message, "31300", Symbol.Underlyings.Item(0).UnderlyingMarketSegmentID, False)
                    AddTag(message, "309", Symbol.Underlyings.Item(0).UnderlyingSecurityID, False)
                    AddTag(message, "305", Symbol.Underlyings.Item(0).UnderlyingSecurityIDSource, False)
                End If
                AddTag(message, "996", Symbol.UnitofMeasure, True)
                AddTag(message, "1940", Symbol.AssetType, True)
                AddTag(message, "29831", Symbol.AssetSubType, True)
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                AddTag(message, "28890", Symbol.DepositType, True)
                AddTag(message, "106", Symbol.Issuer, True)
                AddTag(message, "225", Symbol.IssueDate, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                AddTag(message, "30341", Symbol.QuotingStartTime, True)
                AddTag(message, "30345", Symbol.QuotingEndTime, True)
                AddTag(message, "31803", Symbol.InstrumentAuctionType, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "223", Symbol.CouponRate, True)
                AddTag(message, "28895", Symbol.PreviousCouponPaymentDate, True)
                AddTag(message, "224", Symbol.CouponPaymentDate, True)
                AddTag(message, "1950", Symbol.CouponDayCount, True)
                AddTag(message, "1946", Symbol.CouponType, True)
                AddTag(message, "470", Symbol.CountryOfIssue, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "25170", Symbol.FlatIndicator, True)
                AddTag(message, "30762", Symbol.WarrantType, True)
                AddTag(message, "25200", Symbol.CoverIndicator, True)
                ' The four volatility corridor values, for opening, intraday, closing and
                ' continuous trading, close the symbol-level fields before the attributes group.
                AddTag(message, "25221", Symbol.VolatilityCorridorOpeningAuction, True)
                AddTag(message, "25222", Symbol.VolatilityCorridorIntradayAuction, True)
                AddTag(message, "25223", Symbol.VolatilityCorridorClosingAuction, True)
                AddTag(message, "25224", Symbol.VolatilityCorridorContinuous, True)
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                ' Segment entries keep the EurexRDI80 layout, with the fixed "1" and symbol-level
                ' session fields at the end of each entry.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If

            ' Three versions share this body. Compared with EurexRDI100 it adds ContractDateType
            ' 32865, DisplayDayOfWeek 25239, and the message-level PriceDelta 811 and
            ' RiskSensitivityFactor 28904. It no longer writes Issuer 106.
            Case FixMessageVersion.EurexRDI110,
                 FixMessageVersion.EurexRDI111,
                 FixMessageVersion.EurexRDI120
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "28900", Symbol.LegRatioMultiplier, True)
                AddTag(message, "893", Symbol.LastFragment, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "25215", Symbol.ContractIdentificationEligibility, True)
                AddTag(message, "25216", Symbol.IsPrimary, True)
                AddTag(message, "30866", Symbol.ContractDate, True)
                ' ContractDateType sits between ContractDate and ContractMonthYear.
                ' DisplayDayOfWeek is placed between the week and month display fields.
                AddTag(message, "32865", Symbol.ContractDateType, True)
                AddTag(message, "32340", Symbol.ContractMonthYear, True)
                AddTag(message, "30865", Symbol.ContractCycleType, True)
                AddTag(message, "31865", Symbol.ContractCycleSubType, True)
                AddTag(message, "30867", Symbol.ContractFrequency, True)
                AddTag(message, "25186", Symbol.ContractDisplayInstruction, True)
                AddTag(message, "25210", Symbol.DisplayDay, True)
                AddTag(message, "25220", Symbol.DisplayRelativeDay, True)
                AddTag(message, "25212", Symbol.DisplayWeek, True)
                AddTag(message, "25239", Symbol.DisplayDayOfWeek, True)
                AddTag(message, "25211", Symbol.DisplayMonth, True)
                AddTag(message, "25189", Symbol.DisplayQuarter, True)
                AddTag(message, "25214", Symbol.DisplaySeason, True)
                AddTag(message, "25213", Symbol.DisplayYear, True)
                AddTag(message, "28791", Symbol.DisplayName, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                ' PriceDelta and RiskSensitivityFactor are message properties, not Symbol fields.
                ' They need to be set on this message object before building.
                AddTag(message, "811", PriceDelta, True)
                AddTag(message, "28904", RiskSensitivityFactor, True)
                AddTag(message, "55", Symbol.Symbol, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                If Symbol.Underlyings.Count > 0 Then
                    AddTag(message, "31300", Symbol.Underlyings.Item(0).UnderlyingMarketSegmentID, False)
                    AddTag(message, "309", Symbol.Underlyings.Item(0).UnderlyingSecurityID, False)
                    AddTag(message, "305", Symbol.Underlyings.Item(0).UnderlyingSecurityIDSource, False)
                End If
                AddTag(message, "996", Symbol.UnitofMeasure, True)
                AddTag(message, "1940", Symbol.AssetType, True)
                AddTag(message, "29831", Symbol.AssetSubType, True)
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                AddTag(message, "28890", Symbol.DepositType, True)
                ' Issue date follows deposit type directly; the issuer field that EurexRDI100
                ' wrote at this point is absent.
                AddTag(message, "225", Symbol.IssueDate, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                AddTag(message, "30341", Symbol.QuotingStartTime, True)
                AddTag(message, "30345", Symbol.QuotingEndTime, True)
                AddTag(message, "31803", Symbol.InstrumentAuctionType, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "223", Symbol.CouponRate, True)
                AddTag(message, "28895", Symbol.PreviousCouponPaymentDate, True)
                AddTag(message, "224", Symbol.CouponPaymentDate, True)
                AddTag(message, "1950", Symbol.CouponDayCount, True)
                AddTag(message, "1946", Symbol.CouponType, True)
                AddTag(message, "470", Symbol.CountryOfIssue, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "25170", Symbol.FlatIndicator, True)
                AddTag(message, "30762", Symbol.WarrantType, True)
                AddTag(message, "25200", Symbol.CoverIndicator, True)
                AddTag(message, "25221", Symbol.VolatilityCorridorOpeningAuction, True)
                AddTag(message, "25222", Symbol.VolatilityCorridorIntradayAuction, True)
                AddTag(message, "25223", Symbol.VolatilityCorridorClosingAuction, True)
                AddTag(message, "25224", Symbol.VolatilityCorridorContinuous, True)
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                ' Segment entries are unchanged from EurexRDI100, nested rule groups and trailing
                ' session fields included.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If

            ' This extends the EurexRDI110 layout with MaxTradeVol 1140, passed with False. It
            ' writes ContractDate under both 2962 and 30866, and ContractFrequency under both 2982
            ' and 30867, with each pair reading the same Symbol property.
            Case FixMessageVersion.EurexRDI121
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "28900", Symbol.LegRatioMultiplier, True)
                AddTag(message, "893", Symbol.LastFragment, True)
                ' Tag 1140 passes False among neighbours that pass True. The MIAX branch writes
                ' the same property under 9551 instead.
                AddTag(message, "1140", Symbol.MaxTradeVol, False)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "25215", Symbol.ContractIdentificationEligibility, True)
                AddTag(message, "25216", Symbol.IsPrimary, True)
                ' Tags 2962 and 30866 carry the same Symbol.ContractDate value, so any change to
                ' that property changes both tags.
                AddTag(message, "2962", Symbol.ContractDate, True)
                AddTag(message, "30866", Symbol.ContractDate, True)
                AddTag(message, "32865", Symbol.ContractDateType, True)
                AddTag(message, "32340", Symbol.ContractMonthYear, True)
                AddTag(message, "30865", Symbol.ContractCycleType, True)
                AddTag(message, "31865", Symbol.ContractCycleSubType, True)
                ' Tags 2982 and 30867 both read Symbol.ContractFrequency and are written next to
                ' each other.
                AddTag(message, "2982", Symbol.ContractFrequency, True)
                AddTag(message, "30867", Symbol.ContractFrequency, True)
                AddTag(message, "25186", Symbol.ContractDisplayInstruction, True)
                AddTag(message, "25210", Symbol.DisplayDay, True)
                AddTag(message, "25220", Symbol.DisplayRelativeDay, True)
                AddTag(message, "25212", Symbol.DisplayWeek, True)
                AddTag(message, "25239", Symbol.DisplayDayOfWeek, True)
                AddTag(message, "25211", Symbol.DisplayMonth, True)
                AddTag(message, "25189", Symbol.DisplayQuarter, True)
                AddTag(message, "25214", Symbol.DisplaySeason, True)
                AddTag(message, "25213", Symbol.DisplayYear, True)
                AddTag(message, "28791", Symbol.DisplayName, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "811", PriceDelta, True)
                AddTag(message, "28904", RiskSensitivityFactor, True)
                AddTag(message, "55", Symbol.Symbol, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                ' Only item 0 of Underlyings contributes 31300, 309 and 305, guarded by the Count
                ' check.
                If Symbol.Underlyings.Count > 0 Then
                    AddTag(message, "31300", Symbol.Underlyings.Item(0).UnderlyingMarketSegmentID, False)
                    AddTag(message, "309", Symbol.Underlyings.Item(0).UnderlyingSecurityID, False)
                    AddTag(message, "305", Symbol.Underlyings.Item(0).UnderlyingSecurityIDSource, False)
                End If
                AddTag(message, "996", Symbol.UnitofMeasure, True)
                AddTag(message, "1940", Symbol.AssetType, True)
                AddTag(message, "29831", Symbol.AssetSubType, True)
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                AddTag(message, "28890", Symbol.DepositType, True)
                AddTag(message, "225", Symbol.IssueDate, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                AddTag(message, "30341", Symbol.QuotingStartTime, True)
                AddTag(message, "30345", Symbol.QuotingEndTime, True)
                AddTag(message, "31803", Symbol.InstrumentAuctionType, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "223", Symbol.CouponRate, True)
                AddTag(message, "28895", Symbol.PreviousCouponPaymentDate, True)
                AddTag(message, "224", Symbol.CouponPaymentDate, True)
                AddTag(message, "1950", Symbol.CouponDayCount, True)
                AddTag(message, "1946", Symbol.CouponType, True)
                AddTag(message, "470", Symbol.CountryOfIssue, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "25170", Symbol.FlatIndicator, True)
                AddTag(message, "30762", Symbol.WarrantType, True)
                AddTag(message, "25200", Symbol.CoverIndicator, True)
                AddTag(message, "25221", Symbol.VolatilityCorridorOpeningAuction, True)
                AddTag(message, "25222", Symbol.VolatilityCorridorIntradayAuction, True)
                AddTag(message, "25223", Symbol.VolatilityCorridorClosingAuction, True)
                AddTag(message, "25224", Symbol.VolatilityCorridorContinuous, True)
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                ' Segment entries keep the EurexRDI110 layout.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If

            ' This is the EurexRDI121 layout plus the midpoint trading fields 28913 and 28914 and
            ' a security-classification group appended after the market segments.
            Case FixMessageVersion.EurexRDI130
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "28900", Symbol.LegRatioMultiplier, True)
                AddTag(message, "893", Symbol.LastFragment, True)
                AddTag(message, "1140", Symbol.MaxTradeVol, False)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "25215", Symbol.ContractIdentificationEligibility, True)
                AddTag(message, "25216", Symbol.IsPrimary, True)
                AddTag(message, "2962", Symbol.ContractDate, True)
                AddTag(message, "30866", Symbol.ContractDate, True)
                AddTag(message, "32865", Symbol.ContractDateType, True)
                AddTag(message, "32340", Symbol.ContractMonthYear, True)
                AddTag(message, "30865", Symbol.ContractCycleType, True)
                AddTag(message, "31865", Symbol.ContractCycleSubType, True)
                AddTag(message, "2982", Symbol.ContractFrequency, True)
                AddTag(message, "30867", Symbol.ContractFrequency, True)
                AddTag(message, "25186", Symbol.ContractDisplayInstruction, True)
                AddTag(message, "25210", Symbol.DisplayDay, True)
                AddTag(message, "25220", Symbol.DisplayRelativeDay, True)
                AddTag(message, "25212", Symbol.DisplayWeek, True)
                AddTag(message, "25239", Symbol.DisplayDayOfWeek, True)
                AddTag(message, "25211", Symbol.DisplayMonth, True)
                AddTag(message, "25189", Symbol.DisplayQuarter, True)
                AddTag(message, "25214", Symbol.DisplaySeason, True)
                AddTag(message, "25213", Symbol.DisplayYear, True)
                AddTag(message, "28791", Symbol.DisplayName, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "811", PriceDelta, True)
                AddTag(message, "28904", RiskSensitivityFactor, True)
                AddTag(message, "55", Symbol.Symbol, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                If Symbol.Underlyings.Count > 0 Then
                    AddTag(message, "31300", Symbol.Underlyings.Item(0).UnderlyingMarketSegmentID, False)
                    AddTag(message, "309", Symbol.Underlyings.Item(0).UnderlyingSecurityID, False)
                    AddTag(message, "305", Symbol.Underlyings.Item(0).UnderlyingSecurityIDSource, False)
                End If
                AddTag(message, "996", Symbol.UnitofMeasure, True)
                AddTag(message, "1940", Symbol.AssetType, True)
                AddTag(message, "29831", Symbol.AssetSubType, True)
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                AddTag(message, "28890", Symbol.DepositType, True)
                AddTag(message, "225", Symbol.IssueDate, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                AddTag(message, "30341", Symbol.QuotingStartTime, True)
                AddTag(message, "30345", Symbol.QuotingEndTime, True)
                AddTag(message, "31803", Symbol.InstrumentAuctionType, True)
                ' MidpointTrading and MidpointExecVenueID are new here and sit just before the
                ' parties group.
                AddTag(message, "28913", Symbol.MidpointTrading, True)
                AddTag(message, "28914", Symbol.MidpointExecVenueID, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "223", Symbol.CouponRate, True)
                AddTag(message, "28895", Symbol.PreviousCouponPaymentDate, True)
                AddTag(message, "224", Symbol.CouponPaymentDate, True)
                AddTag(message, "1950", Symbol.CouponDayCount, True)
                AddTag(message, "1946", Symbol.CouponType, True)
                AddTag(message, "470", Symbol.CountryOfIssue, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "25170", Symbol.FlatIndicator, True)
                AddTag(message, "30762", Symbol.WarrantType, True)
                AddTag(message, "25200", Symbol.CoverIndicator, True)
                AddTag(message, "25221", Symbol.VolatilityCorridorOpeningAuction, True)
                AddTag(message, "25222", Symbol.VolatilityCorridorIntradayAuction, True)
                AddTag(message, "25223", Symbol.VolatilityCorridorClosingAuction, True)
                AddTag(message, "25224", Symbol.VolatilityCorridorContinuous, True)
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                ' Segment entries are the same as EurexRDI121. The classification group below is
                ' written after the whole segments group has closed.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If
                ' Classifications are written last and only when present. Tag 1582 carries the
                ' count, then each entry gives 1583 Reason and 1584 Value, led by 1583. All three
                ' pass True, unlike Eurex counts such as 454 and 864, which pass False.
                If Symbol.SecurityClassifications.Count > 0 Then
                    AddTag(message, "1582", Symbol.SecurityClassifications.Count, True)
                    For Each classification In Symbol.SecurityClassifications
                        AddTag(message, "1583", classification.Reason, True)
                        AddTag(message, "1584", classification.Value, True)
                    Next
                End If

            ' This is the EurexRDI130 layout plus PriceNotation 32763 after the leg ratio
            ' multiplier and three extra fields on each leg.
            Case FixMessageVersion.EurexRDI131
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                If Symbol.SecurityAltIDs.Count > 0 Then
                    AddTag(message, "454", Symbol.SecurityAltIDs.Count, False)
                    For Each altid In Symbol.SecurityAltIDs
                        AddTag(message, "455", altid.SecurityAltID, True)
                        AddTag(message, "456", altid.SecurityAltIDSource, True)
                    Next
                End If
                AddTag(message, "167", Symbol.SecurityType, False)
                AddTag(message, "965", Symbol.SecurityStatus, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "207", Symbol.SecurityExchange, True)
                AddTag(message, "461", Symbol.CFICode, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "28900", Symbol.LegRatioMultiplier, True)
                ' PriceNotation is inserted between 28900 and 893, and every later tag keeps its
                ' EurexRDI130 position.
                AddTag(message, "32763", Symbol.PriceNotation, True)
                AddTag(message, "893", Symbol.LastFragment, True)
                AddTag(message, "1140", Symbol.MaxTradeVol, False)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "25215", Symbol.ContractIdentificationEligibility, True)
                AddTag(message, "25216", Symbol.IsPrimary, True)
                AddTag(message, "2962", Symbol.ContractDate, True)
                AddTag(message, "30866", Symbol.ContractDate, True)
                AddTag(message, "32865", Symbol.ContractDateType, True)
                AddTag(message, "32340", Symbol.ContractMonthYear, True)
                AddTag(message, "30865", Symbol.ContractCycleType, True)
                AddTag(message, "31865", Symbol.ContractCycleSubType, True)
                AddTag(message, "2982", Symbol.ContractFrequency, True)
                AddTag(message, "30867", Symbol.ContractFrequency, True)
                AddTag(message, "25186", Symbol.ContractDisplayInstruction, True)
                AddTag(message, "25210", Symbol.DisplayDay, True)
                AddTag(message, "25220", Symbol.DisplayRelativeDay, True)
                AddTag(message, "25212", Symbol.DisplayWeek, True)
                AddTag(message, "25239", Symbol.DisplayDayOfWeek, True)
                AddTag(message, "25211", Symbol.DisplayMonth, True)
                AddTag(message, "25189", Symbol.DisplayQuarter, True)
                AddTag(message, "25214", Symbol.DisplaySeason, True)
                AddTag(message, "25213", Symbol.DisplayYear, True)
                AddTag(message, "28791", Symbol.DisplayName, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "2577", Symbol.StrikePricePrecision, True)
                AddTag(message, "231", Symbol.ContractMultiplier, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "2578", Symbol.OrigStrikePrice, True)
                AddTag(message, "25034", Symbol.ContractGenerationNumber, True)
                AddTag(message, "2574", Symbol.LowExercisePriceOptionIndicator, True)
                AddTag(message, "1197", Symbol.ValuationMethod, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                AddTag(message, "2579", Symbol.SettlSubMethod, True)
                AddTag(message, "734", PriorSettlPrice, True)
                AddTag(message, "811", PriceDelta, True)
                AddTag(message, "28904", RiskSensitivityFactor, True)
                AddTag(message, "55", Symbol.Symbol, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "609", leg.LegSecurityType, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "566", leg.LegPrice, True)
                        ' Three new fields are appended after 566 on each leg: related price,
                        ' related price type and trading style. Each leg entry still starts with
                        ' 600 and now ends with 31194.
                        AddTag(message, "30810", leg.LegRelatedPrice, True)
                        AddTag(message, "30419", leg.LegRelatedPriceType, True)
                        AddTag(message, "31194", leg.LegTradingStyle, True)
                    Next
                End If
                If Symbol.Underlyings.Count > 0 Then
                    AddTag(message, "31300", Symbol.Underlyings.Item(0).UnderlyingMarketSegmentID, False)
                    AddTag(message, "309", Symbol.Underlyings.Item(0).UnderlyingSecurityID, False)
                    AddTag(message, "305", Symbol.Underlyings.Item(0).UnderlyingSecurityIDSource, False)
                End If
                AddTag(message, "996", Symbol.UnitofMeasure, True)
                AddTag(message, "1940", Symbol.AssetType, True)
                AddTag(message, "29831", Symbol.AssetSubType, True)
                AddTag(message, "60", TransactTime, True)
                AddTag(message, "1787", Symbol.RefTickTableID, True)
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                AddTag(message, "28890", Symbol.DepositType, True)
                AddTag(message, "225", Symbol.IssueDate, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "562", Symbol.MinTradeVol, True)
                AddTag(message, "30341", Symbol.QuotingStartTime, True)
                AddTag(message, "30345", Symbol.QuotingEndTime, True)
                AddTag(message, "31803", Symbol.InstrumentAuctionType, True)
                AddTag(message, "28913", Symbol.MidpointTrading, True)
                AddTag(message, "28914", Symbol.MidpointExecVenueID, True)
                If Symbol.InstrumentParties.Count > 0 Then
                    AddTag(message, "1018", Symbol.InstrumentParties.Count, False)
                    For Each party In Symbol.InstrumentParties
                        AddTag(message, "1019", party.InstrumentPartyID, False)
                        AddTag(message, "1050", party.InstrumentPartyIDSource, False)
                        AddTag(message, "1051", party.InstrumentPartyRole, False)
                        AddTag(message, "2378", party.InstrumentPartyRoleQualifier, True)
                    Next
                End If
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "223", Symbol.CouponRate, True)
                AddTag(message, "28895", Symbol.PreviousCouponPaymentDate, True)
                AddTag(message, "224", Symbol.CouponPaymentDate, True)
                AddTag(message, "1950", Symbol.CouponDayCount, True)
                AddTag(message, "1946", Symbol.CouponType, True)
                AddTag(message, "470", Symbol.CountryOfIssue, True)
                AddTag(message, "561", Symbol.RoundLot, True)
                AddTag(message, "25170", Symbol.FlatIndicator, True)
                AddTag(message, "30762", Symbol.WarrantType, True)
                AddTag(message, "25200", Symbol.CoverIndicator, True)
                AddTag(message, "25221", Symbol.VolatilityCorridorOpeningAuction, True)
                AddTag(message, "25222", Symbol.VolatilityCorridorIntradayAuction, True)
                AddTag(message, "25223", Symbol.VolatilityCorridorClosingAuction, True)
                AddTag(message, "25224", Symbol.VolatilityCorridorContinuous, True)
                AddTag(message, "870", Symbol.InstAttribs.Count, False)
                For Each attrib In Symbol.InstAttribs
                    AddTag(message, "871", attrib.InstAttribType, False)
                    AddTag(message, "872", attrib.InstAttribValue, False)
                Next
                If Symbol.Events.Count > 0 Then
                    AddTag(message, "864", Symbol.Events.Count, False)
                    For Each evnt In Symbol.Events
                        AddTag(message, "865", evnt.EventType, True)
                        AddTag(message, "866", evnt.EventDate, True)
                    Next
                End If
                AddTag(message, "2576", Symbol.PricePrecision, True)
                AddTag(message, "969", Symbol.MinPriceIncrement, True)
                AddTag(message, "28888", Symbol.MinPriceIncrementClearing, True)
                AddTag(message, "1146", Symbol.MinPriceIncrementAmount, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                        AddTag(message, "1377", marketSegment.MultilegModel, True)
                        AddTag(message, "423", marketSegment.PriceType, True)
                        AddTag(message, "28876", marketSegment.PostTradeAnonymity, True)
                        AddTag(message, "28878", marketSegment.SettlBusinessDays, True)
                        If marketSegment.QuoteSizeRules.Count > 0 Then
                            AddTag(message, "2558", marketSegment.QuoteSizeRules.Count, False)
                            For Each quoteSizeRule In marketSegment.QuoteSizeRules
                                AddTag(message, "647", quoteSizeRule.MinBidSize, False)
                                AddTag(message, "648", quoteSizeRule.MinOfferSize, False)
                            Next
                        End If
                        If marketSegment.PriceRangeRules.Count > 0 Then
                            AddTag(message, "2550", marketSegment.PriceRangeRules.Count, False)
                            For Each priceRangeRule In marketSegment.PriceRangeRules
                                AddTag(message, "2556", priceRangeRule.PriceRangeRuleID, False)
                            Next
                        End If
                        AddTag(message, "1309", "1", False)
                        AddTag(message, "336", Symbol.TradingSessionID, False)
                        AddTag(message, "625", Symbol.TradingSessionSubID, False)
                    Next
                End If
                ' As in EurexRDI130, classifications close the body when any exist, with each 1583
                ' and 1584 pair read from one item.
                If Symbol.SecurityClassifications.Count > 0 Then
                    AddTag(message, "1582", Symbol.SecurityClassifications.Count, True)
                    For Each classification In Symbol.SecurityClassifications
                        AddTag(message, "1583", classification.Reason, True)
                        AddTag(message, "1584", classification.Value, True)
                    Next
                End If

            ' This is a short market-data layout. It writes the update action, security ID,
            ' description, type, subtype and product complex, then legs and market segments when
            ' present, and TransactTime last. No Symbol name, maturity or strike is written.
            Case FixMessageVersion.EurexEMDI
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                ' Each leg entry starts with 602 and has five fields, with no 600 or 609 in this
                ' layout.
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                ' Segments carry only 1300 and 1144 each, with no nested rule groups, unlike the
                ' reference-data layouts.
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                    Next
                End If
                AddTag(message, "60", TransactTime, True)

            ' This matches EurexEMDI except that each leg entry starts with 600, followed by 602.
            Case FixMessageVersion.EurexEMDI25
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                    Next
                End If
                AddTag(message, "60", TransactTime, True)

            ' Sixteen versions share this body. Compared with EurexEMDI25 it adds 55 after the
            ' update action, plus maturity date, strike, put or call, option attribute, exercise
            ' style and settlement method. Each leg also gains a 609 security type between 602 and
            ' 603.
            Case FixMessageVersion.EurexEMDI40,
                FixMessageVersion.EurexEMDI50,
                FixMessageVersion.EurexEMDI60,
                FixMessageVersion.EurexEMDI61,
                FixMessageVersion.EurexEMDI70,
                FixMessageVersion.EurexEMDI71,
                FixMessageVersion.EurexEMDI80,
                FixMessageVersion.EurexEMDI81,
                FixMessageVersion.EurexEMDI90,
                FixMessageVersion.EurexEMDI91,
                FixMessageVersion.EurexEMDI100,
                FixMessageVersion.EurexEMDI101,
                FixMessageVersion.EurexEMDI110,
                FixMessageVersion.EurexEMDI111,
                FixMessageVersion.EurexEMDI120,
                FixMessageVersion.EurexEMDI121
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "55", Symbol.Symbol, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        ' Tag 609 passes False here, whereas the reference-data layouts pass True
                        ' for the same leg field.
                        AddTag(message, "609", leg.LegSecurityType, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                    Next
                End If
                AddTag(message, "60", TransactTime, True)

            ' This writes the same tags, order and flags as the EurexEMDI40 to EurexEMDI121 case.
            ' It is a separate Case, so edits to that shared layout do not reach this version
            ' unless repeated here.
            Case FixMessageVersion.EurexEMDI130
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "55", Symbol.Symbol, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "609", leg.LegSecurityType, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "566", leg.LegPrice, True)
                    Next
                End If
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                    Next
                End If
                AddTag(message, "60", TransactTime, True)

            ' This is EurexEMDI130 with the three extra leg fields 30810, 30419 and 31194 appended
            ' to each leg entry, mirroring the EurexRDI131 change.
            Case FixMessageVersion.EurexEMDI131
                AddTag(message, "980", Symbol.SecurityUpdateAction, True)
                AddTag(message, "55", Symbol.Symbol, True)
                AddTag(message, "48", Symbol.SecurityID, False)
                AddTag(message, "107", Symbol.SecurityDesc, True)
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "762", Symbol.SecuritySubType, True)
                AddTag(message, "1227", Symbol.ProductComplex, True)
                AddTag(message, "541", Symbol.MaturityDate, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "206", Symbol.OptAttribute, True)
                AddTag(message, "1194", Symbol.ExerciseStyle, True)
                AddTag(message, "1193", Symbol.SettlMethod, True)
                If Symbol.Legs.Count > 0 Then
                    AddTag(message, "555", Symbol.Legs.Count, True)
                    For Each leg In Symbol.Legs
                        AddTag(message, "600", leg.LegSymbol, False)
                        AddTag(message, "602", leg.LegSecurityID, False)
                        AddTag(message, "609", leg.LegSecurityType, False)
                        AddTag(message, "603", leg.LegSecurityIDSource, True)
                        AddTag(message, "623", leg.LegRatioQty, True)
                        AddTag(message, "624", leg.LegSide, False)
                        AddTag(message, "566", leg.LegPrice, True)
                        AddTag(message, "30810", leg.LegRelatedPrice, True)
                        AddTag(message, "30419", leg.LegRelatedPriceType, True)
                        AddTag(message, "31194", leg.LegTradingStyle, True)
                    Next
                End If
                If Symbol.MarketSegments.Count > 0 Then
                    AddTag(message, "1310", Symbol.MarketSegments.Count, True)
                    For Each marketSegment In Symbol.MarketSegments
                        AddTag(message, "1300", marketSegment.MarketSegmentID, False)
                        AddTag(message, "1144", marketSegment.ImpliedMarketIndicator, True)
                    Next
                End If
                AddTag(message, "60", TransactTime, True)

            ' Fields are written in ascending tag order from 15 up to 9808, then Text on 58 and
            ' the legs group. Among the fields outside the legs group only 9749 passes False, and
            ' all leg fields pass False. Several message-level properties are mixed in with the
            ' Symbol values, including ExDestination, the request and response IDs, MatchType, the
            ' trading-collar fields, ProductGroupCode, SpreadType and Text.
            Case FixMessageVersion.MIAX
                AddTag(message, "15", Symbol.Currency, True)
                AddTag(message, "22", Symbol.SecurityIDSource, True)
                AddTag(message, "55", Symbol.Symbol, True)
                AddTag(message, "100", ExDestination, True)
                AddTag(message, "120", Symbol.SettlCurrency, True)
                AddTag(message, "167", Symbol.SecurityType, True)
                AddTag(message, "200", Symbol.MaturityMonthYear, True)
                AddTag(message, "201", Symbol.PutOrCall, True)
                AddTag(message, "202", Symbol.StrikePrice, True)
                AddTag(message, "205", Symbol.MaturityDay, True)
                ' The underlying description comes from the first element of Underlyings.
                ' FirstOrDefault returns Nothing for an empty collection, the ?. operator then
                ' yields Nothing instead of throwing, and If substitutes String.Empty. An empty
                ' collection and a missing description therefore both pass String.Empty to AddTag
                ' rather than Nothing.
                AddTag(message, "307", If(Symbol.Underlyings.FirstOrDefault()?.UnderlyingSecurityDes, String.Empty), True)
                ' Tag 311 reads the symbol-level UnderlyingSymbol property, not the first
                ' underlying item used for 307 just above.
                AddTag(message, "311", Symbol.UnderlyingSymbol, True)
                AddTag(message, "320", SecurityReqID, True)
                AddTag(message, "322", SecurityResponseID, True)
                AddTag(message, "323", SecurityResponseType, True)
                AddTag(message, "462", Symbol.UnderlyingProduct, True)
                AddTag(message, "574", MatchType, True)
                AddTag(message, "730", Symbol.SettlPriceType, True)
                AddTag(message, "746", Symbol.OpenInterestQty, True)
                AddTag(message, "947", Symbol.StrikeCurrency, True)
                ' This branch writes several common Symbol properties under its own numbered tags.
                ' MinTradeVol and MaxTradeVol go to 9550 and 9551, and unit of measure, settlement
                ' method, cleared volume and the limit prices use 955x tags, unlike the numbers
                ' the other branches use for the same properties.
                AddTag(message, "9461", Symbol.OptionExpirationType, True)
                AddTag(message, "9550", Symbol.MinTradeVol, True)
                AddTag(message, "9551", Symbol.MaxTradeVol, True)
                AddTag(message, "9552", Symbol.BlockTickValue, True)
                AddTag(message, "9553", Symbol.UnitofMeasure, True)
                AddTag(message, "9554", Symbol.UnitOfMeasureQty, True)
                AddTag(message, "9556", Symbol.SettlMethod, True)
                AddTag(message, "9557", Symbol.ClearedVolume, True)
                AddTag(message, "9558", Symbol.HighLimitPrice, True)
                AddTag(message, "9559", Symbol.LowLimitPrice, True)
                AddTag(message, "9560", TradingCollarVariationType, True)
                AddTag(message, "9561", TradingCollarVariation, True)
                AddTag(message, "9749", ProductGroupCode, False)
                AddTag(message, "9751", SpreadType, True)
                AddTag(message, "9801", Symbol.FirstTradeDate, True)
                AddTag(message, "9802", Symbol.LastTradeDate, True)
                AddTag(message, "9803", Symbol.FirstNoticeDate, True)
                AddTag(message, "9804", Symbol.LastNoticeDate, True)
                AddTag(message, "9805", Symbol.FirstDeliveryDate, True)
                AddTag(message, "9806", Symbol.LastDeliveryDate, True)
                AddTag(message, "9807", Symbol.ValuationDate, True)
                AddTag(message, "9808", Symbol.ContractDate, True)
                ' Text here is the message's own property, while the other branches that write 58
                ' read Symbol.Text.
                AddTag(message, "58", Text, True)
                ' The legs count is written even when there are no legs. Each leg entry starts
                ' with 602 and includes 611 LegMaturityDate, which no other branch writes. One
                ' leg, for example, gives 555 with 1 followed by 602, 623, 624 and 611.
                AddTag(message, "555", Symbol.Legs.Count, True)
                For Each leg In Symbol.Legs
                    AddTag(message, "602", leg.LegSecurityID, False)
                    AddTag(message, "623", leg.LegRatioQty, False)
                    AddTag(message, "624", leg.LegSide, False)
                    AddTag(message, "611", leg.LegMaturityDate, False)
                Next

        End Select
        ' The finished text is converted with the ASCII encoding, which maps each character to one
        ' byte. Any character outside the 7-bit range, such as an accented letter in a
        ' description, becomes '?', so such content is altered rather than rejected. The returned
        ' array therefore has the same length as the built string.
        Return System.Text.Encoding.ASCII.GetBytes(message.ToString())
    End Function

End Class
