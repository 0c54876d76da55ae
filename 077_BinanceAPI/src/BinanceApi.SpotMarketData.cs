/*
 * Declares the Refit contract for spot market data under /api/v3. Most routes bind their arguments
 * straight into the URL template, and only the two trade-history calls add an API key header taken
 * from a per-call argument.
 */
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;
using Refit;
using System.Threading;
using System.Threading.Tasks;

namespace BinanceAPI;

public interface IBinanceSpotMarketDataApi
{
    [Get("/api/v3/ping")]
    Task<ApiResponse<object>> TestConnectivityAsync(CancellationToken cancellation);

    [Get("/api/v3/exchangeInfo")]
    Task<ApiResponse<BinanceExchangeInfo>> GetExchangeInfoAsync(CancellationToken cancellation);

    [Get("/api/v3/depth?symbol={symbol}&limit={limit}")]
    Task<ApiResponse<BinanceOrderBook>> GetOrderBookAsync(string symbol, int limit, CancellationToken cancellation);

    /// <summary>
    /// limit=1000 is fixed in the template, so callers choose only the symbol, interval, start and
    /// end. Changing the row count means editing the template.
    /// </summary>
    [Get("/api/v3/klines?symbol={symbol}&interval={interval}&startTime={start}&endTime={end}&limit=1000")]
    Task<ApiResponse<BinanceBar[]>> GetCandlestickDataAsync(string symbol, string interval, long start, long end, CancellationToken cancellation);

    [Get("/api/v3/ticker/price")]
    Task<ApiResponse<BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(CancellationToken cancellation);

    [Get("/api/v3/ticker/24hr")]
    Task<ApiResponse<BinanceTicker[]>> GetTickersAsync(CancellationToken cancellation);

    [Get("/api/v3/ticker/bookTicker")]
    Task<ApiResponse<BinanceOrderBookTicker[]>> GetBookTickersAsync(CancellationToken cancellation);

    [Get("/api/v3/trades")]
    Task<ApiResponse<BinanceTrade[]>> GetRecentTradesAsync(BinanceTradesQueryParams queryParams, CancellationToken cancellation);

    /// <summary>
    /// [Header] makes Refit set X-MBX-APIKEY from the apiKey argument on each call.
    /// GetRecentTradesAsync takes the same parameter type without a key.
    /// </summary>
    [Get("/api/v3/historicalTrades")]
    Task<ApiResponse<BinanceTrade[]>> GetTradesHistoryAsync(BinanceTradesQueryParams queryParams, [Header("X-MBX-APIKEY")] string apiKey, CancellationToken cancellation);

    [Get("/api/v3/aggTrades")]
    Task<ApiResponse<BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(BinanceAggregatedTradesQueryParams queryParams, [Header("X-MBX-APIKEY")] string apiKey, CancellationToken cancellation);
}
