using System.Runtime.Serialization;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

/// <summary>
/// Transaction types of the account's transactions (the "type" of a transaction and the type filter of the transactions request); HEARTBEAT marks a heartbeat line of the transaction stream.
/// </summary>
[JsonConverter(typeof(JsonStringEnumConverter<TransactionTypeEnum>))]
internal enum TransactionTypeEnum
{
	[EnumMember(Value = "CREATE"), JsonStringEnumMemberName("CREATE")]
	Create,
	[EnumMember(Value = "CLOSE"), JsonStringEnumMemberName("CLOSE")]
	Close,
	[EnumMember(Value = "REOPEN"), JsonStringEnumMemberName("REOPEN")]
	Reopen,
	[EnumMember(Value = "CLIENT_CONFIGURE"), JsonStringEnumMemberName("CLIENT_CONFIGURE")]
	ClientConfigure,
	[EnumMember(Value = "CLIENT_CONFIGURE_REJECT"), JsonStringEnumMemberName("CLIENT_CONFIGURE_REJECT")]
	ClientConfigureReject,
	[EnumMember(Value = "TRANSFER_FUNDS"), JsonStringEnumMemberName("TRANSFER_FUNDS")]
	TransferFunds,
	[EnumMember(Value = "TRANSFER_FUNDS_REJECT"), JsonStringEnumMemberName("TRANSFER_FUNDS_REJECT")]
	TransferFundsReject,
	[EnumMember(Value = "MARKET_ORDER"), JsonStringEnumMemberName("MARKET_ORDER")]
	MarketOrder,
	[EnumMember(Value = "MARKET_ORDER_REJECT"), JsonStringEnumMemberName("MARKET_ORDER_REJECT")]
	MarketOrderReject,
	[EnumMember(Value = "FIXED_PRICE_ORDER"), JsonStringEnumMemberName("FIXED_PRICE_ORDER")]
	FixedPriceOrder,
	[EnumMember(Value = "LIMIT_ORDER"), JsonStringEnumMemberName("LIMIT_ORDER")]
	LimitOrder,
	[EnumMember(Value = "LIMIT_ORDER_REJECT"), JsonStringEnumMemberName("LIMIT_ORDER_REJECT")]
	LimitOrderReject,
	[EnumMember(Value = "STOP_ORDER"), JsonStringEnumMemberName("STOP_ORDER")]
	StopOrder,
	[EnumMember(Value = "STOP_ORDER_REJECT"), JsonStringEnumMemberName("STOP_ORDER_REJECT")]
	StopOrderReject,
	[EnumMember(Value = "MARKET_IF_TOUCHED_ORDER"), JsonStringEnumMemberName("MARKET_IF_TOUCHED_ORDER")]
	MarketIfTouchedOrder,
	[EnumMember(Value = "MARKET_IF_TOUCHED_ORDER_REJECT"), JsonStringEnumMemberName("MARKET_IF_TOUCHED_ORDER_REJECT")]
	MarketIfTouchedOrderReject,
	[EnumMember(Value = "TAKE_PROFIT_ORDER"), JsonStringEnumMemberName("TAKE_PROFIT_ORDER")]
	TakeProfitOrder,
	[EnumMember(Value = "TAKE_PROFIT_ORDER_REJECT"), JsonStringEnumMemberName("TAKE_PROFIT_ORDER_REJECT")]
	TakeProfitOrderReject,
	[EnumMember(Value = "STOP_LOSS_ORDER"), JsonStringEnumMemberName("STOP_LOSS_ORDER")]
	StopLossOrder,
	[EnumMember(Value = "STOP_LOSS_ORDER_REJECT"), JsonStringEnumMemberName("STOP_LOSS_ORDER_REJECT")]
	StopLossOrderReject,
	[EnumMember(Value = "GUARANTEED_STOP_LOSS_ORDER"), JsonStringEnumMemberName("GUARANTEED_STOP_LOSS_ORDER")]
	GuaranteedStopLossOrder,
	[EnumMember(Value = "GUARANTEED_STOP_LOSS_ORDER_REJECT"), JsonStringEnumMemberName("GUARANTEED_STOP_LOSS_ORDER_REJECT")]
	GuaranteedStopLossOrderReject,
	[EnumMember(Value = "TRAILING_STOP_LOSS_ORDER"), JsonStringEnumMemberName("TRAILING_STOP_LOSS_ORDER")]
	TrailingStopLossOrder,
	[EnumMember(Value = "TRAILING_STOP_LOSS_ORDER_REJECT"), JsonStringEnumMemberName("TRAILING_STOP_LOSS_ORDER_REJECT")]
	TrailingStopLossOrderReject,
	[EnumMember(Value = "ORDER_FILL"), JsonStringEnumMemberName("ORDER_FILL")]
	OrderFill,
	[EnumMember(Value = "ORDER_CANCEL"), JsonStringEnumMemberName("ORDER_CANCEL")]
	OrderCancel,
	[EnumMember(Value = "ORDER_CANCEL_REJECT"), JsonStringEnumMemberName("ORDER_CANCEL_REJECT")]
	OrderCancelReject,
	[EnumMember(Value = "ORDER_CLIENT_EXTENSIONS_MODIFY"), JsonStringEnumMemberName("ORDER_CLIENT_EXTENSIONS_MODIFY")]
	OrderClientExtensionsModify,
	[EnumMember(Value = "ORDER_CLIENT_EXTENSIONS_MODIFY_REJECT"), JsonStringEnumMemberName("ORDER_CLIENT_EXTENSIONS_MODIFY_REJECT")]
	OrderClientExtensionsModifyReject,
	[EnumMember(Value = "TRADE_CLIENT_EXTENSIONS_MODIFY"), JsonStringEnumMemberName("TRADE_CLIENT_EXTENSIONS_MODIFY")]
	TradeClientExtensionsModify,
	[EnumMember(Value = "TRADE_CLIENT_EXTENSIONS_MODIFY_REJECT"), JsonStringEnumMemberName("TRADE_CLIENT_EXTENSIONS_MODIFY_REJECT")]
	TradeClientExtensionsModifyReject,
	[EnumMember(Value = "MARGIN_CALL_ENTER"), JsonStringEnumMemberName("MARGIN_CALL_ENTER")]
	MarginCallEnter,
	[EnumMember(Value = "MARGIN_CALL_EXTEND"), JsonStringEnumMemberName("MARGIN_CALL_EXTEND")]
	MarginCallExtend,
	[EnumMember(Value = "MARGIN_CALL_EXIT"), JsonStringEnumMemberName("MARGIN_CALL_EXIT")]
	MarginCallExit,
	[EnumMember(Value = "DELAYED_TRADE_CLOSURE"), JsonStringEnumMemberName("DELAYED_TRADE_CLOSURE")]
	DelayedTradeClosure,
	[EnumMember(Value = "DAILY_FINANCING"), JsonStringEnumMemberName("DAILY_FINANCING")]
	DailyFinancing,
	[EnumMember(Value = "DIVIDEND_ADJUSTMENT"), JsonStringEnumMemberName("DIVIDEND_ADJUSTMENT")]
	DividendAdjustment,
	[EnumMember(Value = "RESET_RESETTABLE_PL"), JsonStringEnumMemberName("RESET_RESETTABLE_PL")]
	ResetResettablePl,
	[EnumMember(Value = "HEARTBEAT"), JsonStringEnumMemberName("HEARTBEAT")]
	Heartbeat,
}
