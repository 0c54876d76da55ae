namespace BinanceVendor;

using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// USDT-M futures: what the futures trading vendor (BinanceOrderVendor) calls in another form than 021 and 077
/// write it: the clients' requests without a priority (the vendor's requests go at high priority, as the trading
/// base's do), pushes to its symbol vendor, and the futures position helpers (key, open, merge). Written from those
/// calls.
/// </summary>
internal static class FuturesTradingJoin
{
    public static Task<BinanceResponse<BinancePosition[]>> GetPositionsAsync(this IBinanceFuturesTradingClient client, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.GetPositionsAsync(priority, token);

    public static Task<BinanceResponse<BinanceLeverageInfo[]>> GetLeverageInfoAsync(this IBinanceFuturesTradingClient client, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.GetLeverageInfoAsync(priority, token);

    public static Task<BinanceResponse<BinancePositionMode>> GetPositionModeAsync(this IBinanceFuturesTradingClient client, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.GetPositionModeAsync(priority, token);

    public static Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelOrdersAsync(this IBinanceFuturesTradingClient client, string symbol, long[] orderIds, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.CancelOrdersAsync(symbol, orderIds, priority, token);

    public static Task<BinanceResponse<BinanceMultiAssetsMode>> GetMultiAssetsModeAsync(this IBinanceMultiAssetClient client, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.GetMultiAssetsModeAsync(priority, token);

    public static Task<BinanceResponse<BinanceAssetIndex[]>> GetAssetIndicesAsync(this IBinanceMultiAssetClient client, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.GetAssetIndicesAsync(priority, token);

    /// <summary>All symbols' configuration when no symbol is named.</summary>
    public static Task<BinanceResponse<BinanceSymbolConfiguration[]>> GetSymbolsConfigurationAsync(this IBinanceSymbolConfigurationClient client, string symbol = null, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.GetSymbolsConfigurationAsync(symbol, priority, token);

    public static Task<BinanceResponse<BinanceOrder[]>> PlaceMultipleOrdersAsync(this IBinancePlaceMultipleOrdersClient client, BinanceNewOrderQueryParams[] queryParams, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.PlaceMultipleOrdersAsync(queryParams, priority, token);

    public static Task<BinanceResponse<BinanceOrder>> CancelOrderAsync(this IBinanceTradingClient client, BinanceCancelOrderQueryParams queryParams, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.CancelOrderAsync(queryParams, priority, token);

    public static Task<BinanceResponse<BinanceOrder>> NewOrderAsync(this IBinanceTradingClient client, BinanceNewOrderQueryParams queryParams, BinanceRequestPriority priority = BinanceRequestPriority.High, CancellationToken token = default)
        => client.NewOrderAsync(queryParams, priority, token);

    /// <summary>A symbol message pushed through the connection's symbol vendor (the futures market data vendor).</summary>
    public static void PushMessage(this ISymbolVendor vendor, Message message) => (vendor as 낗.MarketDataVendorBase)?.Push(message);

    /// <summary>The key the position cache holds a position under (symbol and position side).</summary>
    public static string GetKey(this BinancePosition position) => 낗.BinanceOrderFactory.낿(position.Symbol, position.PositionSide);

    /// <summary>A position is open while it has an amount.</summary>
    public static bool IsOpened(this BinancePosition position) => 낙.낙넉.낒(position);

    /// <summary>Merges an update into the cached position: the fields the update carries replace the cached ones.</summary>
    public static void Update(this BinancePosition position, BinancePosition update)
    {
        position.Amount = update.Amount ?? position.Amount;
        position.EntryPrice = update.EntryPrice ?? position.EntryPrice;
        position.Leverage = update.Leverage ?? position.Leverage;
        position.LiquidationPrice = update.LiquidationPrice ?? position.LiquidationPrice;
        position.MarginType = update.MarginType ?? position.MarginType;
        position.MaxNotional = update.MaxNotional ?? position.MaxNotional;
        position.UnrealizedProfit = update.UnrealizedProfit ?? position.UnrealizedProfit;
        position.UpdateTime = update.UpdateTime ?? position.UpdateTime;
    }

    /// <summary>Puts the reduce-only choice into an order's settings, replacing one already there.</summary>
    public static IList<SettingItem> AddOrUpdate(this IList<SettingItem> items, int sortIndex, 낙.ReduceOnlyMode mode)
    {
        foreach (var item in items.Where(i => i.Name is "2" or "3").ToList())
            items.Remove(item);

        return 낙.OrderSettingsExtensions.AddReduceOnly(items, sortIndex, mode);
    }
}

/// <summary>The futures order options the trading vendor sets.</summary>
internal static class BinanceOrderParameters
{
    /// <summary>The order only reduces (closes) a position.</summary>
    public const 낙.ReduceOnlyMode ReduceOnly = 낙.ReduceOnlyMode.낒냰낲;
}
