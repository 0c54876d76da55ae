/*
 * Declares one asynchronous call that takes a symbol and a margin type string and returns a
 * wrapped BinanceResult.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceChangeMarginTypeClient
	{
		Task<BinanceResponse<BinanceResult>> ChangeMarginTypeAsync(string symbol, string marginType, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
