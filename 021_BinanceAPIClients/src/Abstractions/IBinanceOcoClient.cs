/*
 * Declares one asynchronous call that takes a new OCO query parameter object and returns a
 * BinanceOCO.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceOcoClient
	{
		Task<BinanceResponse<BinanceOCO>> NewOcoAsync(BinanceNewOCOQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
