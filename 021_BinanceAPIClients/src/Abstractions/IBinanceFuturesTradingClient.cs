/*
 * Declares futures account calls that read positions, leverage info, position mode and income
 * history, and that change position mode and leverage or cancel orders by id. Every method takes a
 * request priority and a cancellation token and returns a BinanceResponse wrapping its result
 * type.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceFuturesTradingClient
	{
		Task<BinanceResponse<BinancePosition[]>> GetPositionsAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceLeverageInfo[]>> GetLeverageInfoAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinancePositionMode>> GetPositionModeAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceResult>> ChangePositionModeAsync(bool isDualSidePosition, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceIncome[]>> GetIncomeHistoryAsync(BinanceIncomeHistoryQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceLeverage>> ChangeLeverageAsync(string symbol, int leverage, BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Takes a symbol and an array of order ids, and shares its result type with
		/// IBinanceTradingClient.CancelAllOrdersAsync.
		/// </summary>
		Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelOrdersAsync(string symbol, long[] orderIdArray, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
