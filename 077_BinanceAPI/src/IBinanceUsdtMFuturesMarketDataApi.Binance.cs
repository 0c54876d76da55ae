/*
 * Declares the USDT-margined futures public market-data endpoints as a Refit interface, so Refit
 * generates the HTTP client and each method maps to one GET request. Every call returns an
 * ApiResponse wrapper, which carries the status, headers and deserialized body instead of throwing
 * on an error status, so callers have to check it themselves. Route placeholders such as {symbol}
 * are filled from the parameters of the same name. The query-parameter objects are flattened into
 * the query string.
 */
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;

using Refit;

namespace BinanceAPI;

public interface IBinanceUsdtMFuturesMarketDataApi
{
    /// <summary>
    /// The body is typed as object and goes unused; only the status shows whether the server
    /// answered.
    /// </summary>
    [Get("/fapi/v1/ping")]                                                                          Task<ApiResponse<object>> TestConnectivityAsync(CancellationToken cancellation);
    [Get("/fapi/v1/exchangeInfo")]                                                                  Task<ApiResponse<BinanceExchangeInfo>> GetExchangeInfoAsync(CancellationToken cancellation);
    [Get("/fapi/v1/depth?symbol={symbol}&limit={limit}")]                                           Task<ApiResponse<BinanceOrderBook>> GetOrderBookAsync(string symbol, int limit, CancellationToken cancellation);

    /// <summary>
    /// The limit is fixed at 1000 bars in the route, so a range holding more bars needs several
    /// calls with advancing start and end times. For example, symbol XUSDT with interval
    /// BinanceBarInterval.HOUR1 yields
    /// ...klines?symbol=XUSDT&amp;interval=1h&amp;startTime=...&amp;endTime=...&amp;limit=1000.
    /// </summary>
    [Get("/fapi/v1/klines?symbol={symbol}&interval={interval}&startTime={start}&endTime={end}&limit=1000")]             Task<ApiResponse<BinanceBar[]>> GetCandlestickDataAsync(string symbol, string interval, long start, long end, CancellationToken cancellation);
    [Get("/fapi/v1/ticker/price")]                                                                  Task<ApiResponse<BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(CancellationToken cancellation);
    [Get("/fapi/v1/ticker/24hr")]                                                                   Task<ApiResponse<BinanceTicker[]>> GetTickersAsync(CancellationToken cancellation);
    [Get("/fapi/v1/ticker/bookTicker")]                                                             Task<ApiResponse<BinanceOrderBookTicker[]>> GetBookTickersAsync(CancellationToken cancellation);
    [Get("/fapi/v1/trades")]                                                                        Task<ApiResponse<BinanceTrade[]>> GetRecentTradesAsync(BinanceTradesQueryParams queryParams, CancellationToken cancellation);
    /// <summary>
    /// Only the historical and aggregated trade calls take the API key, which is sent as the
    /// X-MBX-APIKEY header on each request.
    /// </summary>
    [Get("/fapi/v1/historicalTrades")]                                                              Task<ApiResponse<BinanceTrade[]>> GetTradesHistoryAsync(BinanceTradesQueryParams queryParams, [Header("X-MBX-APIKEY")] string apiKey, CancellationToken cancellation);
    [Get("/fapi/v1/aggTrades")]                                                                     Task<ApiResponse<BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(BinanceAggregatedTradesQueryParams queryParams, [Header("X-MBX-APIKEY")] string apiKey, CancellationToken cancellation);
    /// <summary>
    /// Uses the /futures/data prefix rather than /fapi/v1, so it shares the base address but not
    /// the route prefix.
    /// </summary>
    [Get("/futures/data/openInterestHist")]                                                         Task<ApiResponse<BinanceOpenInterestStatistics[]>> GetOpenInterestHistoryAsync(BinanceOpenInterestHistoryQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/fundingRate")]                                                                   Task<ApiResponse<BinanceFundingRate[]>> GetFundingRateHistoryAsync(BinanceFundingRateHistoryQueryParams queryParams, CancellationToken cancellation);
    [Get("/fapi/v1/premiumIndex")]                                                                  Task<ApiResponse<BinancePremiumIndex[]>> GetPremiumIndicesAsync(CancellationToken cancellation);
}
