Imports T4
Imports T4.Messages

''' <summary>026's wire messages: written to bytes, read back through the message factory.</summary>
Public Class MessageRoundTripTests

    Private Shared Function RoundTrip(Of T As Message)(poMsg As T) As T
        Dim lbData As Byte() = poMsg.Bytes
        Dim loBack As Message = Message.GetMessageFromMessageType(poMsg.MessageType, poMsg.MessageVersion, lbData)
        Return Assert.IsType(Of T)(loBack)
    End Function

    <Fact>
    Public Sub Login_RoundTrips()
        Dim loMsg As New MsgLogin() With {.Firm = "FirmA", .Username = "user1", .Password = "pw", .AppName = "Tests",
            .AppLicense = Guid.Empty.ToString(), .APISystem = APISystem.API, .NewPassword = "", .Mode = LoginMode.Login}
        Dim loBack = RoundTrip(loMsg)
        Assert.Equal("FirmA", loBack.Firm)
        Assert.Equal("user1", loBack.Username)
        Assert.Equal("pw", loBack.Password)
        Assert.Equal("Tests", loBack.AppName)
        Assert.Equal(APISystem.API, loBack.APISystem)
    End Sub

    <Fact>
    Public Sub SSIChallenge_RoundTrips()
        Dim lbChallenge As Byte() = {7, 0, 42, 255}
        Dim loBack = RoundTrip(New MsgSSIChallenge() With {.ChallengeValue = lbChallenge})
        Assert.Equal(lbChallenge, loBack.ChallengeValue)
    End Sub

    <Fact>
    Public Sub MarketDepthUpdate_RoundTrips()
        Dim loMsg As New MsgMarketDepthD() With {.MarketID = "XCME_Eq ES (M26)", .DepthLevels = DepthLevels.Normal,
            .Time = New Date(2026, 6, 1, 14, 30, 5)}
        Dim loDepth = loMsg.GetDepth()
        loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(New Price(4512.25D), 12, 3))
        loDepth.Bids.Add(New MsgMarketDepthD.DepthLine(New Price(4512D), 40, 7))
        loDepth.Offers.Add(New MsgMarketDepthD.DepthLine(New Price(4512.5D), 9, 2))
        Dim loTrade = loMsg.GetTrade()
        loTrade.TotalTradedVolume = 1500
        loTrade.LastTradePrice = New Price(4512.25D)
        loTrade.LastTradeVolume = 2
        loMsg.GetMode().Mode = MarketMode.Open

        Dim loBack = RoundTrip(loMsg)
        Assert.Equal("XCME_Eq ES (M26)", loBack.MarketID)
        Assert.Equal(loMsg.Time, loBack.Time)
        Dim loBackDepth = loBack.GetDepth()
        Assert.Equal(2, loBackDepth.Bids.Count)
        Assert.Equal(New Price(4512.25D), loBackDepth.Bids(0).Price)
        Assert.Equal(12, loBackDepth.Bids(0).Volume)
        Assert.Equal(7, loBackDepth.Bids(1).NumOfOrders)
        Assert.Equal(New Price(4512.5D), loBackDepth.Offers(0).Price)
        Assert.Equal(1500, loBack.GetTrade().TotalTradedVolume)
        Assert.Equal(New Price(4512.25D), loBack.GetTrade().LastTradePrice.Value)
        Assert.Equal(MarketMode.Open, loBack.GetMode().Mode)
    End Sub

    <Fact>
    Public Sub RTDMarketDepth_OfAnOlderVersion_RoundTrips()
        Dim loMsg As New MsgRTDMarketDepth() With {.MarketID = "XCME_Eq ES (M26)", .MessageVersion = 2}
        loMsg.GetTrade().NetChange = New Price(-1.25D)
        loMsg.GetDepth().Bids.Add(New MsgRTDMarketDepth.DepthLine(New Price(4512.25D), 12, 3, ImpliedPriceType.None))
        loMsg.GetDepth().Offers.Add(New MsgRTDMarketDepth.DepthLine(New Price(4512.5D), 9, 2, ImpliedPriceType.None))
        Dim loBack = RoundTrip(loMsg)
        Assert.Equal(1, loBack.GetDepth().Bids.Count)
        Assert.Equal(New Price(4512.25D), loBack.GetDepth().Bids(0).Price)
        Assert.Equal(1, loBack.GetDepth().Offers.Count)
        Assert.Equal(9, loBack.GetDepth().Offers(0).Volume)
    End Sub

    <Fact>
    Public Sub OrderUpdate_RoundTrips()
        Dim loMsg As New MsgOrderUpdateD() With {.UniqueID = "ORD-1", .AccountID = "ACC-9", .MarketID = "XCME_Eq ES (M26)",
            .Time = New Date(2026, 6, 1, 9, 0, 0), .Status = OrderStatus.Working, .Change = OrderChange.SubmissionSuccess,
            .BuySell = BuySell.Buy, .PriceType = PriceType.Limit, .TimeType = TimeType.Normal,
            .CurrentVolume = 5, .CurrentLimitPrice = New Price(4500.75D), .ExchangeOrderID = "EX77", .UserName = "trader"}
        Dim loBack = RoundTrip(loMsg)
        Assert.Equal("ORD-1", loBack.UniqueID)
        Assert.Equal("ACC-9", loBack.AccountID)
        Assert.Equal("XCME_Eq ES (M26)", loBack.MarketID)
        Assert.Equal(OrderStatus.Working, loBack.Status)
        Assert.Equal(BuySell.Buy, loBack.BuySell)
        Assert.Equal(PriceType.Limit, loBack.PriceType)
        Assert.Equal(5, loBack.CurrentVolume)
        Assert.Equal(New Price(4500.75D), loBack.CurrentLimitPrice.Value)
        Assert.Equal("EX77", loBack.ExchangeOrderID)
    End Sub

    <Fact>
    Public Sub Fields_ReadBackAsWritten()
        ' ICE multicast snapshot: LastMessageSequenceID takes four bytes on both sides, so the fields after it keep their values.
        Dim loSnap As New MsgICEImpactMarketSnapshot() With {.MessageVersion = CShort(ICEImpact.MessageVersion.MULTICAST),
            .MarketID = 42, .LastMessageSequenceID = 7001, .OpenInterestDate = "2026-06-01", .SettlementPrice = 12345,
            .PreviousDaySettlementPrice = 12000}
        Dim loSnapBack = RoundTrip(loSnap)
        Assert.Equal(7001, loSnapBack.LastMessageSequenceID)
        Assert.Equal("2026-06-01", loSnapBack.OpenInterestDate)
        Assert.Equal(12345L, loSnapBack.SettlementPrice)
        Assert.Equal(12000L, loSnapBack.PreviousDaySettlementPrice)

        ' ICE dynamic fields: tag 29 carries its declared length like every other tag, so the tags after it stay aligned.
        Dim loFields As New ICEProductDefinitionDynamicFields() With {.NumFields = 2, .ProductID = 77,
            .BlockDetails = New List(Of ICEProductDefinitionDynamicFields.BlockDetail) From {
                New ICEProductDefinitionDynamicFields.BlockDetail() With {.BlockType = "B", .TradeType = "T1", .MinQty = 50}}}
        Dim loMem As New MemoryStream()
        loFields.WriteToStream(New BinaryWriter(loMem))
        Dim loFieldsBack As New ICEProductDefinitionDynamicFields()
        loFieldsBack.ParseStream(New BinaryReader(New MemoryStream(loMem.ToArray())))
        Assert.Equal(1, loFieldsBack.BlockDetails.Count)
        Assert.Equal(50L, loFieldsBack.BlockDetails(0).MinQty)
        Assert.Equal(77, loFieldsBack.ProductID)

        ' The token request's own version carries IdentityOnly.
        Dim loToken = RoundTrip(New MsgAuthenticationTokenRequest() With {.UserID = "USER1", .IdentityOnly = True})
        Assert.Equal("USER1", loToken.UserID)
        Assert.True(loToken.IdentityOnly)
    End Sub

    <Fact>
    Public Sub CFEPITCH_BuiltMessages_ReadBackTheSameFields()
        Dim loDef As New MsgCFEPITCHFuturesInstrumentDefinition() With {.Symbol = "VXM6", .FuturesFlags = 1,
            .LegCount = 2, .VarianceBlockOffset = 41, .LegOffset = 41 + 52, .RealizeVariance = 123456, .FedFundsRate = 525}
        loDef.Legs.Add(New MsgCFEPITCHFuturesInstrumentDefinition.StrategyLeg(1, "VXM6"))
        loDef.Legs.Add(New MsgCFEPITCHFuturesInstrumentDefinition.StrategyLeg(-1, "VXN6"))
        Dim loDefBack = RoundTrip(loDef)
        Assert.Equal(123456L, loDefBack.RealizeVariance)
        Assert.Equal(525L, loDefBack.FedFundsRate)
        Assert.Equal({"VXM6", "VXN6"}, loDefBack.Legs.Select(Function(l) l.LegSymbol))
        Assert.Equal(-1, loDefBack.Legs(1).LegRatio)

        Dim loSpin As New MsgCFEPITCHSpinOutgoingMessage() With {.Unit = 3, .Sequence = 77,
            .PITCHMessage = New MsgCFEPITCHGapResponse() With {.Unit = 3, .Sequence = 100, .Count = 5, .Status = "A"}}
        Dim loSpinBack = RoundTrip(loSpin)
        Assert.Equal(3, loSpinBack.Unit)
        Assert.Equal(77, loSpinBack.Sequence)
        Dim loGap = Assert.IsType(Of MsgCFEPITCHGapResponse)(loSpinBack.PITCHMessage)
        Assert.Equal(5US, loGap.Count)
        Assert.Equal("A", loGap.Status)
    End Sub

#Disable Warning BC40000 ' MsgContractTrade is obsolete but still decoded by the message factory.
    <Fact>
    Public Sub ContractTrade_BatchSpanningMinutes_RoundTrips()
        Dim ldtFirst As New Date(2026, 6, 1, 14, 30, 0)
        Dim loMsg As New MsgContractTrade() With {.ExchangeID = "CME_Eq", .ContractID = "ES"}
        loMsg.Trades.Add(New MsgContractTrade.Trade() With {.MarketID = "XCME_Eq ES (M26)", .Time = ldtFirst, .TotalTradedVolume = 10, .LastTradeVolume = 1})
        loMsg.Trades.Add(New MsgContractTrade.Trade() With {.MarketID = "XCME_Eq ES (M26)", .Time = ldtFirst.AddMinutes(5), .TotalTradedVolume = 12, .LastTradeVolume = 2})
        Dim loBack = RoundTrip(loMsg)
        Assert.Equal(2, loBack.Trades.Count)
        Assert.Equal(ldtFirst, loBack.Trades(0).Time)
        Assert.Equal(ldtFirst.AddMinutes(5), loBack.Trades(1).Time)
        Assert.Equal(12, loBack.Trades(1).TotalTradedVolume)
    End Sub
#Enable Warning BC40000

    <Fact>
    Public Sub EurexETI_ExecutionResponse_RoundTrips()
        Dim ldtExec As Date = New Date(2026, 6, 1, 14, 30, 5, DateTimeKind.Utc).AddTicks(1234567)
        Dim loMsg As New MsgEurexETIImmediateExecutionResponse() With {.MessageVersion = 70, .ExecID = ldtExec, .SecurityID = 42}
        loMsg.Fills.Add(New ETIFill() With {.FillPx = 4512.25, .FillQty = 3, .FillMatchID = 11UI, .FillExecID = 21})
        loMsg.Fills.Add(New ETIFill() With {.FillPx = 4512.5, .FillQty = 2, .FillMatchID = 12UI, .FillExecID = 22})
        loMsg.LegExecs.Add(New ETIInstrumentLegExec() With {.LegSecurityID = 7, .LegExecID = 31})
        Dim loBack = RoundTrip(loMsg)
        Assert.Equal(ldtExec, loBack.ExecID.Value)
        Assert.Equal({4512.25, 4512.5}, loBack.Fills.Select(Function(f) f.FillPx.Value))
        Assert.Equal(22, loBack.Fills(1).FillExecID.Value)
        Assert.Equal(31, loBack.LegExecs(0).LegExecID.Value)

        ' Up to version 61 a quantity is a whole Int32, and an unset one must stay unset.
        Dim loOld As New MsgEurexETIImmediateExecutionResponse() With {.MessageVersion = 50, .LeavesQty = 4}
        Dim loOldBack = RoundTrip(loOld)
        Assert.Equal(4.0, loOldBack.LeavesQty.Value)
        Assert.False(loOldBack.CxlQty.HasValue)
    End Sub

    <Fact>
    Public Sub FixMessages_ReadBackTheTagsTheyWrite()
        Dim loAck = RoundTrip(New MsgFIXConfirmationAck() With {.ConfirmID = "C-1", .AffirmStatus = "3", .Text = "ratio=2:1"})
        Assert.Equal("C-1", loAck.ConfirmID)
        Assert.Equal("3", loAck.AffirmStatus)
        Assert.Equal("ratio=2:1", loAck.Text)

        Dim loReplace = RoundTrip(New MsgFIXCancelReplace() With {.MessageVersion = FIXUtil.FixMessageVersion.Fidessa,
            .ClearingFirm = "FIRM1", .ClearingAccount = "ACC1"})
        Assert.Equal("FIRM1", loReplace.ClearingFirm)
        Assert.Equal("ACC1", loReplace.ClearingAccount)

        Dim loIncremental As New MsgFIXMarketDataIncremental_CMEMDP3()
        loIncremental.MDEntries.Add(New MsgFIXMarketDataIncremental_CMEMDP3.MDEntry() With {.MDEntryType = "2", .TradeableSize = 7D})
        Assert.Equal(New Decimal?(7D), RoundTrip(loIncremental).MDEntries(0).TradeableSize)

        Dim loReport = RoundTrip(New MsgFIXMarketDataReport() With {.MessageVersion = FIXUtil.FixMessageVersion.EurexEDS, .TotNoMarketSegments = "4"})
        Assert.Equal("4", loReport.TotNoMarketSegments)

        Dim loLeg As New FIXLeg() With {.LegSymbol = "L1"}
        loLeg.NestedParties.Add(New FIXParty() With {.PartyID = "P1", .PartyIDSource = "D", .PartyRole = "24"})
        Dim loNewMultiLeg As New MsgFIXNewOrderMultiLeg() With {.MessageVersion = FIXUtil.FixMessageVersion.Fidessa}
        loNewMultiLeg.Legs.Add(loLeg)
        Dim loParty = RoundTrip(loNewMultiLeg).Legs(0).NestedParties(0)
        Assert.Equal("D", loParty.PartyIDSource)
        Assert.Equal("24", loParty.PartyRole)
        Dim loReplaceMultiLeg As New MsgFIXMultilegOrderCancelReplace() With {.MessageVersion = FIXUtil.FixMessageVersion.Fidessa}
        loReplaceMultiLeg.Legs.Add(loLeg)
        loParty = RoundTrip(loReplaceMultiLeg).Legs(0).NestedParties(0)
        Assert.Equal("D", loParty.PartyIDSource)
        Assert.Equal("24", loParty.PartyRole)

        Dim loEurex As New MsgFIXMarketDataSnapshot() With {.MessageVersion = FIXUtil.FixMessageVersion.EurexEDS}
        loEurex.MDEntries.Add(New FIXMDEntry() With {.MDEntryType = "0", .MDBookType = "1"})
        loEurex.MDEntries.Add(New FIXMDEntry() With {.MDEntryType = "1", .MDBookType = "2"})
        Assert.Equal({"1", "2"}, RoundTrip(loEurex).MDEntries.Select(Function(e) e.MDBookType))
        Dim loT4 As New MsgFIXMarketDataSnapshot() With {.MessageVersion = FIXUtil.FixMessageVersion.T4}
        loT4.MDEntries.Add(New FIXMDEntry() With {.MDEntryType = "2", .TradeDate = "20260601"})
        loT4.MDEntries.Add(New FIXMDEntry() With {.MDEntryType = "2", .TradeDate = "20260602"})
        Assert.Equal({"20260601", "20260602"}, RoundTrip(loT4).MDEntries.Select(Function(e) e.TradeDate))
    End Sub

    <Fact>
    Public Sub T4FixOrders_SendSecurityDescOnce()
        Dim loOrder As New MsgFIXNewOrder() With {.MessageVersion = FIXUtil.FixMessageVersion.T4, .SecurityDesc = "ES Jun26"}
        Dim loReplace As New MsgFIXCancelReplace() With {.MessageVersion = FIXUtil.FixMessageVersion.T4, .SecurityDesc = "ES Jun26"}
        For Each lbData As Byte() In {loOrder.Bytes, loReplace.Bytes}
            Dim lasFields = Text.Encoding.ASCII.GetString(lbData).Split(Chr(1))
            Assert.Equal(1, lasFields.Count(Function(f) f.StartsWith("107=")))
        Next
    End Sub

    <Fact>
    Public Sub EtiOrders_NoValueSelfMatchByte_ParsesTheFieldsAfterIt()
        Dim loMsg As New MsgEurexETIReplaceOrderSingle() With {.MessageVersion = 130,
            .SelfMatchPreventionInstruction = Byte.MaxValue, .FIXClOrdID = "CL-9"}
        Assert.Equal("CL-9", RoundTrip(loMsg).FIXClOrdID)
        Assert.Equal("CL-8", RoundTrip(New MsgEurexETINewOrderSingle() With {.MessageVersion = 130,
            .SelfMatchPreventionInstruction = Byte.MaxValue, .FIXClOrdID = "CL-8"}).FIXClOrdID)
        Assert.Equal("CL-7", RoundTrip(New MsgEurexETINewOrderMultiLeg() With {.MessageVersion = 130,
            .SelfMatchPreventionInstruction = Byte.MaxValue, .FIXClOrdID = "CL-7"}).FIXClOrdID)
    End Sub

    <Fact>
    Public Sub FirmSnapshot_UpdateWithSameValues_ReportsNoChange()
        Dim loContract As New MsgFirmContract() With {.ExchangeID = "CME_Eq", .ContractID = "ES", .Enabled = ThreeState.True, .Margin = 10}
        Dim loExchange As New MsgFirmClearingExchange() With {.ClearingExchange = "CME", .Enabled = True}
        Dim loSnapshot As New MsgFirmSnapshot() With {.FirmID = "FIRMA"}
        Assert.True(loSnapshot.Update(loContract))
        Assert.False(loSnapshot.Update(loContract))
        Assert.True(loSnapshot.Update(loExchange))
        Assert.False(loSnapshot.Update(loExchange))

        Dim loBack = RoundTrip(loSnapshot)
        Assert.False(loBack.Update(loContract))
        Assert.False(loBack.Update(loExchange))
    End Sub

    Private Shared Function NewLeg(piMarketID As Integer) As MsgICEImpactStrategyDefinitionBase.StrategyLeg
        Return New MsgICEImpactStrategyDefinitionBase.StrategyLeg() With {.LegMarketID = piMarketID, .LegRatio = 1, .LegSide = "B",
            .LegRatioQtyNumerator = 1, .LegRatioQtyDenominator = 1, .LegRatioPriceNumerator = 1, .LegRatioPriceDenominator = 1}
    End Function

    Private Shared Function NewHedge(piMarketID As Integer) As MsgICEImpactStrategyDefinitionBase.HedgeDefinition
        Return New MsgICEImpactStrategyDefinitionBase.HedgeDefinition() With {.HedgeMarketID = piMarketID, .HedgeSecurityType = "F",
            .HedgeSide = "S", .HedgePrice = 12345, .HedgePriceDenominator = "2", .HedgeDelta = 55, .HedgeStrategyCode = 3}
    End Function

    <Fact>
    Public Sub IceImpactMessages_ReadBackWhatTheyWrite()
        Dim loFut As New MsgICEImpactFuturesStrategyDefinition() With {.LegDealSupressed = "Y"}
        loFut.Legs.AddRange({NewLeg(11), NewLeg(12)})
        loFut.BlockDetails.Add(New IceBlockDetail() With {.BlockType = "B", .TradeType = "T1", .MinQty = 50})
        Dim loFutBack = RoundTrip(loFut)
        Assert.Equal({11, 12}, loFutBack.Legs.Select(Function(l) l.LegMarketID))
        Assert.Equal(50L, Assert.Single(loFutBack.BlockDetails).MinQty)
        Assert.Equal("Y", loFutBack.LegDealSupressed)

        Dim loNewFut As New MsgICEImpactNewFuturesStrategyDefinition() With {.NumOfCycles = 7}
        loNewFut.Legs.AddRange({NewLeg(21), NewLeg(22)})
        Dim loNewFutBack = RoundTrip(loNewFut)
        Assert.Equal({21, 22}, loNewFutBack.Legs.Select(Function(l) l.LegMarketID))
        Assert.Equal(7, loNewFutBack.NumOfCycles)

        Dim loNewOpt As New MsgICEImpactNewOptionStrategyDefinition() With {.NumOfCycles = 8, .MaxPrice = 999}
        loNewOpt.Legs.AddRange({NewLeg(31), NewLeg(32)})
        loNewOpt.HedgeLegs.AddRange({NewHedge(33), NewHedge(34)})
        Dim loNewOptBack = RoundTrip(loNewOpt)
        Assert.Equal({31, 32}, loNewOptBack.Legs.Select(Function(l) l.LegMarketID))
        Assert.Equal({33, 34}, loNewOptBack.HedgeLegs.Select(Function(h) h.HedgeMarketID))
        Assert.Equal(55, loNewOptBack.HedgeLegs(1).HedgeDelta)
        Assert.Equal(8, loNewOptBack.NumOfCycles)
        Assert.Equal(999L, loNewOptBack.MaxPrice)

        Dim loOpt As New MsgICEImpactOptionStrategyDefinition() With {.IsTradable = "Y"}
        loOpt.Legs.Add(NewLeg(41))
        loOpt.HedgeLegs.AddRange({NewHedge(42), NewHedge(43)})
        loOpt.BlockDetails.Add(New IceBlockDetail() With {.BlockType = "B", .TradeType = "T2", .MinQty = 60})
        Dim loOptBack = RoundTrip(loOpt)
        Assert.Equal({42, 43}, loOptBack.HedgeLegs.Select(Function(h) h.HedgeMarketID))
        Assert.Equal(60L, Assert.Single(loOptBack.BlockDetails).MinQty)
        Assert.Equal("Y", loOptBack.IsTradable)

        Dim loLogin As New MsgICEImpactLoginResponse() With {.RequestSeqID = 5, .Code = "0", .Text = "OK"}
        loLogin.MarketTypesPermissioned.AddRange({"2", "4"})
        Assert.Equal({"2", "4"}, RoundTrip(loLogin).MarketTypesPermissioned.Cast(Of String)())

        Dim loSpecial As New MsgICEImpactSpecialFieldMessage()
        loSpecial.Fields.Add(New MsgICEImpactSpecialFieldMessage.Field(1, 4, 7))
        loSpecial.Fields.Add(New MsgICEImpactSpecialFieldMessage.Field(3, 6, "ABC"))
        loSpecial.Fields.Add(New MsgICEImpactSpecialFieldMessage.Field(2, 8, 9L))
        Assert.Equal({7L, 9L}, RoundTrip(loSpecial).Fields.Select(Function(f) CLng(f.Value)))
    End Sub

    <Fact>
    Public Sub MIAXOnyxRefreshResponse_CarriesDefinitionThatReadsBack()
        ' The DoM message factory is built for .NET 8 only, so the embedded payload is read
        ' back here the way MsgMIAXRefreshResponse reads it: type byte at 9, payload from 10.
        Dim ldTime As Date = New Date(2026, 6, 1, 14, 30, 5).AddTicks(1234567)
        Dim loDef As New MIAXOnyxAppV1.MsgMIAXOnyxSimpleInstrumentDefinition() With {.Timestamp = ldTime, .InstrumentID = 42,
            .UnderlyingAsset = "ES", .ProductGroupCode = "ES", .UnitOfMeasure = "IPNT", .MaturityDate = 20260619,
            .LastDeliveryDate = 20260622, .UnderlyingFutureInstrumentID = 41}
        Dim loRefresh As New MIAXOnyxAppV1.MsgMIAXRefreshResponse() With {.SequenceNumber = 3, .DoMMessage = loDef}
        Dim lbRefresh As Byte() = loRefresh.Bytes
        Assert.Equal(CByte(MIAXOnyxAppV1.MsgMIAXDoM.MIAXDoMMessageType.SimpleInstrumentDefinition), lbRefresh(9))
        Dim loDefBack As New MIAXOnyxAppV1.MsgMIAXOnyxSimpleInstrumentDefinition(loDef.MessageVersion, lbRefresh.Skip(10).ToArray())
        Assert.Equal(ldTime, loDefBack.Timestamp)
        Assert.Equal(42UI, loDefBack.InstrumentID)
        Assert.Equal(20260619UI, loDefBack.MaturityDate)
        Assert.Equal(20260622UI, loDefBack.LastDeliveryDate)
        Assert.Equal(41UI, loDefBack.UnderlyingFutureInstrumentID)
    End Sub

    <Fact>
    Public Sub MarketDetails_BuildsWithLegGapAndFlagsPriceFormatChanges()
        Dim loGap As New MsgMarketDetails() With {.MarketID = "XCME_Eq ES (M26-U26)"}
        loGap.Legs.Add(1, "XCME_Eq ES (U26)", 20260918, -1, "", "", Nothing, 0)
        Assert.Equal("XCME_Eq ES (M26-U26)", RoundTrip(loGap).MarketID)

        Dim loCurrent As New MsgMarketDetails() With {.Decimals = 2, .MinPriceIncrement = New Price(0.25D)}
        loCurrent.Changed = False
        Dim loNew As New MsgMarketDetails() With {.Decimals = 4, .MinPriceIncrement = New Price(0.0025D)}
        loCurrent.ApplyChanges(loNew)
        Assert.True(loCurrent.ClientChanged)
        Assert.Equal(4, loCurrent.Decimals)
        Assert.Equal(New Price(0.0025D), loCurrent.MinPriceIncrement)
    End Sub

    <Fact>
    Public Sub BannerRefresh_RoundTrips()
        Dim loBack = RoundTrip(New MsgBannerRefresh() With {.UserID = "user1"})
        Assert.Equal("user1", loBack.UserID)
    End Sub

    <Fact>
    Public Sub FixGroups_WriteEachFieldUnderItsName()
        Dim loDoc As New System.Xml.XmlDocument()
        Dim loRoot = loDoc.AppendChild(loDoc.CreateElement("Root"))
        Call New FIXMDEntry() With {.TradingReferenceDate = "20260601"}.AddMessageXML(loRoot)
        Call New FIXChartData() With {.BarLowPrice = "4499.25"}.AddMessageXML(loRoot)
        Dim loSymbol As New FIXSymbol()
        loSymbol.SecurityClassifications.Add(New FIXSecurityClassification() With {.Reason = "1", .Value = "EQ"})
        loSymbol.AddMessageXML(loRoot)
        Assert.Equal("20260601", loRoot.SelectSingleNode("MDEntry/@TradingReferenceDate")?.Value)
        Assert.Equal("4499.25", loRoot.SelectSingleNode("ChartData/@BarLowPrice")?.Value)
        Assert.Equal("EQ", loRoot.SelectSingleNode("Symbol/FIXSecurityClassification/@Value")?.Value)
        ' An indicative price goes out under its own type and comes back as that message.
        RoundTrip(New MsgICEImpactFixingIndicativePriceMessage() With {.Currency = "USD", .Price = 123})
    End Sub
End Class
