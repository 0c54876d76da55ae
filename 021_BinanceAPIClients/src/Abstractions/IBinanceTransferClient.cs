/*
 * Declares one asynchronous transfer call that takes a query parameter object and returns a
 * BinanceTransferResult.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceTransferClient
	{
		Task<BinanceResponse<BinanceTransferResult>> TransferAsync(BinanceTransferQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
