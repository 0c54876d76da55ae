/*
 * Declares three asynchronous futures market data reads, two of them driven by query parameter
 * objects for open interest and funding rate history.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceFuturesMarketDataClient
	{
		Task<BinanceResponse<BinanceOpenInterestStatistics[]>> GetOpenInterestHistoryAsync(BinanceOpenInterestHistoryQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceFundingRate[]>> GetFundingRateHistoryAsync(BinanceFundingRateHistoryQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Has no query parameters; only the priority and the cancellation token are passed.
		/// </summary>
		Task<BinanceResponse<BinancePremiumIndex[]>> GetPremiumIndicesAsync(BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
