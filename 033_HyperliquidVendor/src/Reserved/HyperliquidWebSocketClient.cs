/*
 * Declares the callback signatures for status, quotes, depth, trades, positions, account margins,
 * order updates and symbols, alongside two fixed string tables: stream channel names and order
 * type labels.
 */
using System;
using HyperliquidVendor.API.REST.Responses;
using HyperliquidVendor.Internal;

namespace HyperliquidVendor.Reserved;

internal delegate void StatusChangedHandler(StatusInfo status);

internal delegate void QuoteHandler(string symbol, QuoteLevel bid, QuoteLevel ask, DateTime time);

/// <summary>
/// Both margin summaries arrive in one call, the second being the cross-margin one.
/// </summary>
internal delegate void AccountHandler(HyperliquidAccountMarginSummary marginSummary, HyperliquidAccountMarginSummary crossMarginSummary);

/// <summary>
/// Updates arrive as an array, so one call can carry several orders.
/// </summary>
internal delegate void OrderUpdatesHandler(OrderUpdate[] updates);

/// <summary>
/// Names keep mixed casing such as l2Book and clearinghouseState, so new entries must be spelled
/// exactly.
/// </summary>
internal static class Channels
{
	public const string Trades = "trades";

	public const string L2Book = "l2Book";

	public const string OpenOrders = "openOrders";

	public const string OrderUpdates = "orderUpdates";

	public const string ClearinghouseState = "clearinghouseState";

	public const string UserFills = "userFills";
}

internal delegate void Level2Handler(string symbol, Level2Snapshot snapshot);

internal delegate void TradeHandler(string symbol, TradeInfo trade);

internal static class OrderTypeNames
{
	public const string Market = "Market";

	public const string Limit = "Limit";

	/// <summary>
	/// Stop labels contain a space, unlike the one-word Market and Limit.
	/// </summary>
	public const string StopMarket = "Stop Market";

	public const string StopLimit = "Stop Limit";
}

internal delegate void PositionHandler(HyperliquidPosition position);

internal delegate void SymbolUpdateHandler(string symbol, SymbolUpdate update);

internal delegate void SymbolHandler(SymbolInfo symbol);
