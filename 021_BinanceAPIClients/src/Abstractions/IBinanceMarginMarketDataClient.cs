/*
 * Declares one asynchronous read that returns the cross margin pairs as an array.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceMarginMarketDataClient
	{
		Task<BinanceResponse<BinanceCrossMarginPair[]>> GetAllCrossMarginPairsAsync(BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
