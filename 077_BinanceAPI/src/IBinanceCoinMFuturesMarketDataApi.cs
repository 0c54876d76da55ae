using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;
using Refit;

namespace BinanceAPI
{
    /// <summary>
    /// Provides market data from Binance COIN-M futures.
    /// See: https://developers.binance.com/docs/derivatives/coin-margined-futures/market-data
    /// </summary>
    public interface IBinanceCoinMFuturesMarketDataApi
    {
        /// <summary>
        /// Test connectivity to the Rest API.
        /// Weight: 1
        /// </summary>
        /// <param name="cancellation">Task cancellation token.</param>
        [Get("/dapi/v1/ping")]
        Task<ApiResponse<object>> TestConnectivityAsync(CancellationToken cancellation);

        /// <summary>
        /// Get exchange(rules and symbol) information.
        /// Weight: 1
        /// </summary>
        /// <param name="cancellation">Task cancellation token.</param>
        [Get("/dapi/v1/exchangeInfo")]
        Task<ApiResponse<BinanceExchangeInfo>> GetExchangeInfoAsync(CancellationToken cancellation);

        /// <summary>
        /// Get bids and asks and its prices and quantities.
        /// Weight: based on limit (2-10).
        /// </summary>
        /// <param name="symbol">Futures symbol to get order book data.</param>
        /// <param name="limit">5, 10, 20, 50, 100, 500, 1000</param>
        /// <param name="cancellation">Task cancellation token.</param>
        [Get("/dapi/v1/depth?symbol={symbol}&limit={limit}")]
        Task<ApiResponse<BinanceOrderBook>> GetOrderBookAsync(string symbol, int limit, CancellationToken cancellation);

        /// <summary>
        /// Get Kline/candlestick data from Binance COIN-M futures.
        /// Weight: 10.
        /// </summary>
        /// <param name="symbol">Futures symbol.</param>
        /// <param name="interval">Interval can be one of the following: 1m, 3m, 5m, 15m, 30m, 1h, 2h, 4h, 6h, 8h, 12h, 1d, 3d, 1w, 1M.</param>
        /// <param name="start">The time when candle-bar is started, Unix timestamp in milliseconds.</param>
        /// <param name="end">The time when candle-bar is ended, Unix timestamp in milliseconds.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>List of candle-bars.</returns>
        [Get("/dapi/v1/klines?symbol={symbol}&interval={interval}&startTime={start}&endTime={end}&limit=1000")]
        Task<ApiResponse<BinanceBar[]>> GetCandlestickDataAsync(string symbol, string interval, long start, long end, CancellationToken cancellation);

        /// <summary>
        /// Latest price for all symbols.
        /// Weight: 1
        /// </summary>
        /// <param name="cancellation">Task cancellation token.</param>
        [Get("/dapi/v1/ticker/price")]
        Task<ApiResponse<BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(CancellationToken cancellation);

        /// <summary>
        /// 24 hour price change statistics, if no symbol is sent, tickers for all symbols will be returned in an array.
        /// Weight: 1 for a single symbol; 40 when the symbol parameter is omitted
        /// </summary>
        /// <param name="cancellation">Task cancellation token.</param>
        [Get("/dapi/v1/ticker/24hr")]
        Task<ApiResponse<BinanceTicker[]>> GetTickersAsync(CancellationToken cancellation);

        /// <summary>
        /// Best price/qty on the order book for a symbol or symbols.
        /// Weight: 2 for a single symbol; 5 when the symbol parameter is omitted
        /// </summary>
        /// <param name="cancellation">Task cancellation token.</param>
        [Get("/dapi/v1/ticker/bookTicker")]
        Task<ApiResponse<BinanceOrderBookTicker[]>> GetBookTickersAsync(CancellationToken cancellation);

        /// <summary>
        /// Get recent market trades.
        /// Weight: 5
        /// </summary>
        /// <param name="queryParams">"Trades" query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Market trades.</returns>
        [Get("/dapi/v1/trades")]
        Task<ApiResponse<BinanceTrade[]>> GetRecentTradesAsync(BinanceTradesQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get older market historical trades.
        /// Weight: 20
        /// </summary>
        /// <param name="queryParams">"Trades" query parameters.</param>
        /// <param name="apiKey">Your API key.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Market trades.</returns>
        [Get("/dapi/v1/historicalTrades")]
        Task<ApiResponse<BinanceTrade[]>> GetTradesHistoryAsync(BinanceTradesQueryParams queryParams, [Header("X-MBX-APIKEY")] string apiKey, CancellationToken cancellation);

        /// <summary>
        /// Get compressed, aggregate trades history for the given symbol using optional query parameters.
        /// Weight: 20
        /// </summary>
        /// <param name="queryParams">"Trades" query parameters.</param>
        /// <param name="apiKey">Your API key.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Aggregated trades.</returns>
        [Get("/dapi/v1/aggTrades")]
        Task<ApiResponse<BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(BinanceAggregatedTradesQueryParams queryParams, [Header("X-MBX-APIKEY")] string apiKey, CancellationToken cancellation);

        /// <summary>
        /// Get open interest history.
        /// Weight: 0
        /// </summary>
        /// <param name="queryParams">"OpenInterestHistory" query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Open interest statistics.</returns>
        [Get("/futures/data/openInterestHist")]
        Task<ApiResponse<BinanceOpenInterestStatistics[]>> GetOpenInterestHistoryAsync(BinanceOpenInterestHistoryQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get funding rate history.
        /// Weight: 1
        /// </summary>
        /// <param name="queryParams">"FundingRateHistory" query parameters.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Funding rate statistics.</returns>
        [Get("/dapi/v1/fundingRate")]
        Task<ApiResponse<BinanceFundingRate[]>> GetFundingRateHistoryAsync(BinanceFundingRateHistoryQueryParams queryParams, CancellationToken cancellation);

        /// <summary>
        /// Get mark price and funding rate.
        /// Weight: 1 for a single symbol; 10 when the symbol parameter is omitted.
        /// </summary>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>All symbols' premium indices.</returns>
        [Get("/dapi/v1/premiumIndex")]
        Task<ApiResponse<BinancePremiumIndex[]>> GetPremiumIndicesAsync(CancellationToken cancellation);
    }
}
