/*
 * Declares one asynchronous call that takes an array of new-order query parameters and returns an
 * array of BinanceOrder.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinancePlaceMultipleOrdersClient
	{
		Task<BinanceResponse<BinanceOrder[]>> PlaceMultipleOrdersAsync(BinanceNewOrderQueryParams[] queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
