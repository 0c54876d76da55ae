using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Models.MarketData;
using Refit;

namespace BinanceAPI
{
    /// <summary>
    /// Provides market data from Binance Margin.
    /// See: https://developers.binance.com/docs/margin_trading/market-data/rest-api
    /// </summary>
    public interface IBinanceMarginMarketDataApi : IBinanceSpotMarketDataApi
    {
        /// <summary>
        /// Get all cross margin pair information from Binance.
        /// Weight: 1
        /// </summary>
        /// <param name="apiKey">Your API key.</param>
        /// <param name="cancellation">Task cancellation token.</param>
        /// <returns>Cross margin pairs.</returns>
        [Get("/sapi/v1/margin/allPairs")]
        Task<ApiResponse<BinanceCrossMarginPair[]>> GetAllCrossMarginPairsAsync([Header("X-MBX-APIKEY")] string apiKey, CancellationToken cancellation);
    }
}
