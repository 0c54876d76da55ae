/*
 * Declares spot account calls covering listen keys, account and rebate information, open and all
 * orders, placing, querying and cancelling orders, and account trades. Every method takes a
 * request priority and a cancellation token and returns a BinanceResponse around its result.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceTradingClient
	{
		Task<BinanceResponse<BinanceListenKey>> CreateListenKeyAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Both listen-key calls take the key as a string, while CreateListenKeyAsync returns a
		/// BinanceListenKey object, and both return an untyped object payload.
		/// </summary>
		Task<BinanceResponse<object>> PingListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<object>> CloseListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(string brokerId, BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// symbol and isIsolated are both nullable, so either can be left out.
		/// </summary>
		Task<BinanceResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(string? symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceOrder>> NewOrderAsync(BinanceNewOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceOrder>> QueryOrder(BinanceOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceOrder>> CancelOrderAsync(BinanceCancelOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Takes a required symbol and an optional isolated flag.
		/// </summary>
		Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
