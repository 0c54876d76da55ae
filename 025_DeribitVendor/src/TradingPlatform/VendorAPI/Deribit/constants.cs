/*
 * Collects the string constants used for JSON-RPC methods, public endpoints, channels and
 * settings, and builds the extra order settings shown for a symbol and order type. getSetting
 * chooses among a Hidden flag, a Trigger flag and a "Trigger on" selector, and the labels change
 * for options symbols. DeribitConsts also supplies the supported currency list and cross-rate
 * symbol lookups.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.VendorAPI.Deribit;

namespace TradingPlatform.VendorAPI.Deribit;

/// <summary>
/// These are the method strings used as JRpcRequest.Method; WebSocketConnection keys its merged
/// pending requests by these values.
/// </summary>
static class JRpcMethods
{
    internal const string api_public_currencies = "public/get_currencies";
    internal const string api_public_instruments = "public/get_instruments";
    internal const string api_public_test = "public/test";
    internal const string api_public_login = "public/auth";
    internal const string api_public_method_subscribe = "public/subscribe";
    internal const string api_public_method_unsubscribe = "public/unsubscribe";
    internal const string api_private_subscribe = "private/subscribe";
    internal const string api_private_unsubscribe = "private/unsubscribe";
    internal const string api_private_account_summary = "private/get_account_summary";
    internal const string api_private_open_orders_by_currency = "private/get_open_orders_by_currency";
    internal const string api_private_positions = "private/get_positions";
    internal const string api_private_user_trades_by_instrument_and_time = "private/get_user_trades_by_instrument_and_time";
    internal const string api_private_deposits = "private/get_deposits";
    internal const string api_private_transfers = "private/get_transfers";
    internal const string api_private_withdrawals = "private/get_withdrawals";
    internal const string api_private_cancel = "private/cancel";
    internal const string api_private_cancel_all_by_instrument = "private/cancel_all_by_instrument";
    internal const string api_private_close_position = "private/close_position";
    internal const string api_private_buy = "private/buy";
    internal const string api_private_sell = "private/sell";
    internal const string api_private_edit = "private/edit";
    internal const string api_private_logout = "private/logout";
    /// <summary>
    /// These two are channel templates with an {instrument_name} placeholder rather than method
    /// paths. WebSocketConnection.SendRequest treats them as an opposite pair whose pending items
    /// cancel each other.
    /// </summary>
    internal const string api_private_method_quote_dtm = "ticker.{instrument_name}.100ms";
    internal const string api_private_method_ticker_dtm = "book.{instrument_name}.100ms";

}

/// <summary>
/// Names shared by the Hidden and Trigger setting items built below.
/// </summary>
static class Commandtype
{
    public const string Hidden = "Hidden";
    public const string Trigger = "Trigger";
}

static class IList_SettingItem
{
    /// <summary>
    /// Builds a fresh list on each call. For options symbols, Limit gives Hidden and Trigger,
    /// Market gives Trigger, and any other order type gives an empty list. For other symbols, stop
    /// orders add a "Trigger on" selector when not editing; then StopLimit and Market add Trigger,
    /// while Limit and StopMarket add Hidden and Trigger. A new StopMarket order therefore yields
    /// three items and an edited StopLimit order one.
    /// </summary>
    public static IList<SettingItem> getSetting(SymbolType symbolType, string orderType, TimeInForce timeInForce, bool editMode = false)
    {
        List<SettingItem> settings = new List<SettingItem>();

        // Options mode reuses the same setting names with different labels, so the same stored
        // Hidden value means mark IV pricing for options and hiding the order otherwise.
        bool isOptionsMode = symbolType == SymbolType.Options;
        var Hidden = new SettingItemBoolean(Commandtype.Hidden, false, 20) {
            Text = isOptionsMode ? loc._("Mark IV as a price for orders") : loc._("Hide this order from the screen"),
            Relation = new SettingItemRelationEnability("Show|Hide", new SelectItem(string.Empty, 3))
        };
        var Trigger = new SettingItemBoolean(Commandtype.Trigger, false, 40) {
            Text = isOptionsMode ? loc._("Underlying price as a price for orders") : loc._("Trigger this order during trading session"),
        };

        if (isOptionsMode) {
            if (orderType == OrderType.Limit) {
                settings.AddRange(new[] { Hidden, Trigger });
            } else if (orderType == OrderType.Market) {
                settings.Add(Trigger);
            }
        } else {
            if (orderType == OrderType.StopLimit || orderType == OrderType.StopMarket) {
                // The selector defaults to value 2, the Mark price item; the items map Mark, Last
                // and Index price to 2, 1 and 0. The editMode check leaves the trigger source out
                // when an existing order is modified.
                if (!editMode)
                    settings.Add(new SettingItemSelectorLocalized("Trigger on", new SelectItem(string.Empty, 2), new List<SelectItem> { new SelectItem(loc._("Mark price"), 2), new SelectItem(loc._("Last price"), 1), new SelectItem(loc._("Index price"), 0) }, 10));
            }
            if (orderType == OrderType.StopLimit || orderType == OrderType.Market) {
                settings.Add(Trigger);
            }
            else if (orderType == OrderType.Limit || orderType == OrderType.StopMarket) {
                settings.AddRange(new[] { Hidden, Trigger });
            }
        }
        return settings;
    }

    public static IList<SettingItem> getSetting(OrderRequestParameters values)
    {
        // Treats the request as an edit only when its type is ModifyOrder.
        return IList_SettingItem.getSetting(values.Symbol.SymbolType, values.OrderTypeId, values.TimeInForce, values.Type == RequestType.ModifyOrder);
    }
}

/// <summary>
/// Public endpoint paths, including the calls that turn the heartbeat on and off.
/// </summary>
class PublicDataSubKeys
{
    public const string endpoint_get_tradingview_chart_data = "public/get_tradingview_chart_data";
    public const string endpoint_get_book_summary_by_instrument = "/public/get_book_summary_by_instrument";
    public const string endpoint_get_last_trades_by_instrument_and_time = "public/get_last_trades_by_instrument_and_time";
    public const string endpoint_heartbeat = "public/set_heartbeat";
    public const string endpoint_heartbeat_off = "public/disable_heartbeat";

}

/// <summary>
/// Channel name strings; the user entries cover trades, changes, orders and portfolio.
/// </summary>
class Channels
{
    public const string Trades = "trades";
    public const string Quote = "quote";
    public const string Book = "book";
    public const string Ticker = "ticker";
    public const string UserTrades = "user.trades";
    public const string UserChanges = "user.changes";
    public const string UserOrders = "user.orders";
    public const string UserPortfolio = "user.portfolio";
}

/// <summary>
/// Vendor-wide names for setting groups and keys, the test and production endpoints, sort indices
/// and numeric defaults.
/// </summary>
class DeribitConsts
{
    public const string VendorName = "Deribit";
    public const string InfoGroup = "Info";
    public const string TradingGroup = "Trading";
    public const string ConnectionType = "Connection type";
    public const string ApiKey = "apiKey";
    public const string SecretKey = "secretKey";
    public const string TestUrl = "wss://test.deribit.com/ws/api/v2";
    public const string ProductionUrl = "wss://www.deribit.com/ws/api/v2";
    public const string DefaultId = "1";
    public const string Exchange = "Exchange";
    public const string BtcInfo = "BTC info";
    public const string EthInfo = "ETH info";
    public const string AccountActivityGroup = "#40.Account activity";
    public const string TradingInfoGroup = "#20.Trading info";
    public const int SortIndexFirst = 10;
    public const int SortIndexSecond = 20;
    public const int SortIndexThird = 30;
    public const int SortIndexFourth = 40;
    public const int MaxItemsCount = 1000;
    public const decimal DefaultTickSize = 0.0001m;

    /// <summary>
    /// Builds a new array on each access, so changing one caller's copy does not affect others.
    /// </summary>
    public static DeribitCurrency[] SupportedCurrencies => new[] { DeribitCurrency.BTC, DeribitCurrency.ETH, DeribitCurrency.USDC };

    /// <summary>
    /// Returns the same dictionary instance on every access.
    /// </summary>
    public static IDictionary<DeribitCurrency, string> CrossRateSymbols => crossRateSymbols;

    /// <summary>
    /// Holds entries only for BTC and ETH, so the indexer throws KeyNotFoundException for USDC,
    /// while TryGetValue returns false.
    /// </summary>
    private static readonly IDictionary<DeribitCurrency, string> crossRateSymbols = new Dictionary<DeribitCurrency, string>
    {
        [DeribitCurrency.BTC] = "<BTC cross rate symbol>",
        [DeribitCurrency.ETH] = "<ETH cross rate symbol>"
    };
}
