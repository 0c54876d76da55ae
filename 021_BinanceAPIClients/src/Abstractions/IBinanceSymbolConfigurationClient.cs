/*
 * Declares one asynchronous read of symbol configurations for a given symbol, returned as an
 * array.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceSymbolConfigurationClient
	{
		Task<BinanceResponse<BinanceSymbolConfiguration[]>> GetSymbolsConfigurationAsync(string symbol, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
