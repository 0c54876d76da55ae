/*
 * Declares one connectivity check whose response carries an untyped object payload.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;

namespace BinanceAPI.Clients.Abstractions;

public interface IBinanceTestConnectivityClient
{
	Task<BinanceResponse<object>> TestConnectivityAsync(BinanceRequestPriority priority, CancellationToken cancellation);
}
