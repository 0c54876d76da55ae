/*
 * Turns the override-based RCallbacks class into C# events. Each override hands its argument,
 * unchanged, to exactly one matching event, so other code can subscribe with += instead of writing
 * its own subclass. The class keeps no state of its own and does not filter, change or queue
 * anything. Handlers run synchronously on whichever thread calls the override. If a handler
 * throws, the exception leaves the override back to that caller, and any later subscribers on the
 * same event are skipped.
 */
using com.prideren.rapi;
using System;

namespace WeltenoVendor
{
	/// <summary>
	/// The class is sealed, so the forwarding below cannot be changed by subclassing. Any extra
	/// behaviour has to come from the handlers attached to these events.
	/// </summary>
	internal sealed class WeltenoDataCallbacks : RCallbacks
	{
		/// <summary>
		/// The constructor does no setup. Every event starts with no subscribers, so any callback
		/// that arrives before the first += is simply dropped.
		/// </summary>
		public WeltenoDataCallbacks() { }

		/// <summary>
		/// Each event is declared nullable because its backing delegate stays null until a handler
		/// is attached, and it becomes null again when the last handler is removed.
		/// </summary>
		public event Action<AlertInfo>? AlertRecieved;

		public event Action<UserProfileInfo>? UserProfileRecieved;

		public event Action<ExchangeListInfo>? ExchangeListRecieved;

		public event Action<InstrumentSearchInfo>? InstrumentSearchRecieved;

		public event Action<RefDataInfo>? RefDataRecieved;

		public event Action<OptionListInfo>? OptionListRecieved;

		public event Action<InstrumentByUnderlyingInfo>? InstrumentByUnderlyingRecieved;

		public event Action<BinaryContractListInfo>? BinaryContractListRecieved;

		public event Action<BarReplayInfo>? BarReplayRecieved;

		public event Action<BarInfo>? BarRecieved;

		public event Action<TradeInfo>? TradePrintRecieved;

		public event Action<TradeReplayInfo>? TradeReplayRecieved;

		/// <summary>
		/// This event carries the bid and the ask together in one call. BestAskQuoteRecieved and
		/// BestBidQuoteRecieved below each carry only one side.
		/// </summary>
		public event Action<BidInfo, AskInfo>? BestBidAskQuoteRecieved;

		public event Action<AskInfo>? BestAskQuoteRecieved;

		public event Action<BidInfo>? BestBidQuoteRecieved;

		public event Action<OpenPriceInfo>? OpenPriceRecieved;

		public event Action<HighPriceInfo>? HighPriceRecieved;

		public event Action<LowPriceInfo>? LowPriceRecieved;

		public event Action<ClosePriceInfo>? ClosePriceRecieved;

		public event Action<SettlementPriceInfo>? SettlementPriceRecieved;

		public event Action<OpenInterestInfo>? OpenInterestRecieved;

		public event Action<TradeVolumeInfo>? TradeVolumeRecieved;

		public event Action<OrderBookInfo>? LimitOrderBookRecieved;

		/// <summary>
		/// This event uses the same AskInfo type as BestAskQuoteRecieved, but only the AskQuote
		/// override raises it. A handler on one of the two events never sees data sent to the
		/// other.
		/// </summary>
		public event Action<AskInfo>? AskQuoteRecieved;

		public event Action<BidInfo>? BidQuoteRecieved;

		public event Action<DboInfo>? DboRecieved;

		public event Action<DboBookRebuildInfo>? DboBookRebuildRecieved;

		public event Action<AccountListInfo>? AccountListRecieved;

		public event Action<AccountUpdateInfo>? AccountUpdateRecieved;

		public event Action<TradeRouteListInfo>? TradeRouteListRecieved;

		/// <summary>
		/// Open-order replays and general order replays both carry OrderReplayInfo, but they travel
		/// on separate events. A consumer that wants both must subscribe to both.
		/// </summary>
		public event Action<OrderReplayInfo>? OpenOrderReplayRecieved;

		public event Action<OrderReplayInfo>? OrderReplayRecieved;

		public event Action<PnlInfo>? PnlUpdateRecieved;

		public event Action<PnlReplayInfo>? PnlReplayRecieved;

		public event Action<ExecutionReplayInfo>? ExecutionReplayRecieved;

		public event Action<PriceIncrInfo>? PriceIncrUpdateRecieved;

		public event Action<AutoLiquidateInfo>? AutoLiquidateRecieved;

		public event Action<ProductRmsListInfo>? ProductRmsListRecieved;

		public event Action<OrderBustReport>? BustReportRecieved;

		public event Action<OrderCancelReport>? CancelReportRecieved;

		public event Action<OrderFailureReport>? FailureReportRecieved;

		public event Action<OrderFillReport>? FillReportRecieved;

		public event Action<LineInfo>? LineUpdateRecieved;

		public event Action<OrderModifyReport>? ModifyReportRecieved;

		public event Action<OrderNotCancelledReport>? NotCancelledReportRecieved;

		public event Action<OrderNotModifiedReport>? NotModifiedReportRecieved;

		/// <summary>
		/// This event uses the base OrderReport type, but only OtherReport raises it. Fill, cancel,
		/// reject and the other specific reports go only to their own events and are never repeated
		/// here.
		/// </summary>
		public event Action<OrderReport>? OtherReportRecieved;

		public event Action<OrderRejectReport>? RejectReportRecieved;

		public event Action<SodReport>? SodUpdateRecieved;

		public event Action<OrderStatusReport>? StatusReportRecieved;

		public event Action<OrderTradeCorrectReport>? TradeCorrectReportRecieved;

		public event Action<OrderTriggerPulledReport>? TriggerPulledReportRecieved;

		public event Action<OrderTriggerReport>? TriggerReportRecieved;

		public event Action<BracketReplayInfo>? BracketReplayRecieved;

		public event Action<BracketInfo>? BracketUpdateRecieved;

		/// <summary>
		/// The ?. operator reads the event delegate once, before the call. Because of this, a
		/// handler removed on another thread between the null check and the call cannot cause a
		/// NullReferenceException. The one-read pattern is the same on every override below.
		/// </summary>
		public override void Alert(AlertInfo oInfo) => AlertRecieved?.Invoke(oInfo);

		public override void UserProfile(UserProfileInfo oInfo) => UserProfileRecieved?.Invoke(oInfo);

		public override void ExchangeList(ExchangeListInfo oInfo) => ExchangeListRecieved?.Invoke(oInfo);

		public override void InstrumentSearch(InstrumentSearchInfo oInfo) => InstrumentSearchRecieved?.Invoke(oInfo);

		public override void RefData(RefDataInfo oInfo) => RefDataRecieved?.Invoke(oInfo);

		public override void OptionList(OptionListInfo oInfo) => OptionListRecieved?.Invoke(oInfo);

		public override void InstrumentByUnderlying(InstrumentByUnderlyingInfo oInfo) => InstrumentByUnderlyingRecieved?.Invoke(oInfo);

		public override void BinaryContractList(BinaryContractListInfo oInfo) => BinaryContractListRecieved?.Invoke(oInfo);

		public override void BarReplay(BarReplayInfo oInfo) => BarReplayRecieved?.Invoke(oInfo);

		public override void Bar(BarInfo oInfo) => BarRecieved?.Invoke(oInfo);

		public override void TradePrint(TradeInfo oInfo) => TradePrintRecieved?.Invoke(oInfo);

		public override void TradeReplay(TradeReplayInfo oInfo) => TradeReplayRecieved?.Invoke(oInfo);

		/// <summary>
		/// The bid and ask are passed to handlers in the same order they arrive, bid first, then
		/// ask.
		/// </summary>
		public override void BestBidAskQuote(BidInfo oBid, AskInfo oAsk) => BestBidAskQuoteRecieved?.Invoke(oBid, oAsk);

		public override void BestAskQuote(AskInfo oInfo) => BestAskQuoteRecieved?.Invoke(oInfo);

		public override void BestBidQuote(BidInfo oInfo) => BestBidQuoteRecieved?.Invoke(oInfo);

		public override void OpenPrice(OpenPriceInfo oInfo) => OpenPriceRecieved?.Invoke(oInfo);

		public override void HighPrice(HighPriceInfo oInfo) => HighPriceRecieved?.Invoke(oInfo);

		public override void LowPrice(LowPriceInfo oInfo) => LowPriceRecieved?.Invoke(oInfo);

		public override void ClosePrice(ClosePriceInfo oInfo) => ClosePriceRecieved?.Invoke(oInfo);

		public override void SettlementPrice(SettlementPriceInfo oInfo) => SettlementPriceRecieved?.Invoke(oInfo);

		public override void OpenInterest(OpenInterestInfo oInfo) => OpenInterestRecieved?.Invoke(oInfo);

		public override void TradeVolume(TradeVolumeInfo oInfo) => TradeVolumeRecieved?.Invoke(oInfo);

		public override void LimitOrderBook(OrderBookInfo oInfo) => LimitOrderBookRecieved?.Invoke(oInfo);

		public override void AskQuote(AskInfo oInfo) => AskQuoteRecieved?.Invoke(oInfo);

		public override void BidQuote(BidInfo oInfo) => BidQuoteRecieved?.Invoke(oInfo);

		/// <summary>
		/// The two depth-of-book overrides use longer parameter names than the rest. They still
		/// forward the same way, passing the value straight through.
		/// </summary>
		public override void Dbo(DboInfo dboInfo) => DboRecieved?.Invoke(dboInfo);

		public override void DboBookRebuild(DboBookRebuildInfo dboBookRebuildInfo) => DboBookRebuildRecieved?.Invoke(dboBookRebuildInfo);

		public override void AccountList(AccountListInfo oInfo) => AccountListRecieved?.Invoke(oInfo);

		public override void AccountUpdate(AccountUpdateInfo oInfo) => AccountUpdateRecieved?.Invoke(oInfo);

		public override void TradeRouteList(TradeRouteListInfo oInfo) => TradeRouteListRecieved?.Invoke(oInfo);

		/// <summary>
		/// The replay and update overrides do no checks of their own. Whatever the caller passes,
		/// null included, reaches the handlers as-is.
		/// </summary>
		public override void OpenOrderReplay(OrderReplayInfo oInfo) => OpenOrderReplayRecieved?.Invoke(oInfo);

		public override void OrderReplay(OrderReplayInfo oInfo) => OrderReplayRecieved?.Invoke(oInfo);

		public override void PnlUpdate(PnlInfo oInfo) => PnlUpdateRecieved?.Invoke(oInfo);

		public override void PnlReplay(PnlReplayInfo oInfo) => PnlReplayRecieved?.Invoke(oInfo);

		public override void ExecutionReplay(ExecutionReplayInfo oInfo) => ExecutionReplayRecieved?.Invoke(oInfo);

		public override void PriceIncrUpdate(PriceIncrInfo oInfo) => PriceIncrUpdateRecieved?.Invoke(oInfo);

		public override void AutoLiquidate(AutoLiquidateInfo oInfo) => AutoLiquidateRecieved?.Invoke(oInfo);

		public override void ProductRmsList(ProductRmsListInfo oInfo) => ProductRmsListRecieved?.Invoke(oInfo);

		/// <summary>
		/// The order-report overrides run every handler to completion before returning. A slow
		/// handler therefore holds up the caller and any later callback delivered on that thread.
		/// </summary>
		public override void BustReport(OrderBustReport oReport) => BustReportRecieved?.Invoke(oReport);

		public override void CancelReport(OrderCancelReport oReport) => CancelReportRecieved?.Invoke(oReport);

		public override void FailureReport(OrderFailureReport oReport) => FailureReportRecieved?.Invoke(oReport);

		public override void FillReport(OrderFillReport oReport) => FillReportRecieved?.Invoke(oReport);

		public override void LineUpdate(LineInfo oInfo) => LineUpdateRecieved?.Invoke(oInfo);

		public override void ModifyReport(OrderModifyReport oReport) => ModifyReportRecieved?.Invoke(oReport);

		public override void NotCancelledReport(OrderNotCancelledReport oReport) => NotCancelledReportRecieved?.Invoke(oReport);

		public override void NotModifiedReport(OrderNotModifiedReport oReport) => NotModifiedReportRecieved?.Invoke(oReport);

		/// <summary>
		/// Reports that reach this override, rather than one of the specific report overrides, land
		/// only on OtherReportRecieved.
		/// </summary>
		public override void OtherReport(OrderReport oReport) => OtherReportRecieved?.Invoke(oReport);

		public override void RejectReport(OrderRejectReport oReport) => RejectReportRecieved?.Invoke(oReport);

		/// <summary>
		/// The SodReport passed here goes to SodUpdateRecieved and to no other event.
		/// </summary>
		public override void SodUpdate(SodReport oReport) => SodUpdateRecieved?.Invoke(oReport);

		public override void StatusReport(OrderStatusReport oReport) => StatusReportRecieved?.Invoke(oReport);

		public override void TradeCorrectReport(OrderTradeCorrectReport oReport) => TradeCorrectReportRecieved?.Invoke(oReport);

		public override void TriggerPulledReport(OrderTriggerPulledReport oReport) => TriggerPulledReportRecieved?.Invoke(oReport);

		public override void TriggerReport(OrderTriggerReport oReport) => TriggerReportRecieved?.Invoke(oReport);

		/// <summary>
		/// Bracket replays and live bracket updates travel on two separate events. A handler
		/// attached to only one of them misses the other.
		/// </summary>
		public override void BracketReplay(BracketReplayInfo oInfo) => BracketReplayRecieved?.Invoke(oInfo);

		/// <summary>
		/// This is the last forwarding override. Adding a new callback means pairing a new event
		/// with an override written in the same pattern.
		/// </summary>
		public override void BracketUpdate(BracketInfo oInfo) => BracketUpdateRecieved?.Invoke(oInfo);
	}
}
