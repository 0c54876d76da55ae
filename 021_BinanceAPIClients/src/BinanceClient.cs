/*
 * Base for exchange clients, storing the configuration, request limiter and debug logger passed at
 * construction for derived clients to use.
 */
using BinanceAPI.Clients.Business;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Clients
{
	public abstract class BinanceClient
	{
		protected readonly BinanceClientConfig Config;
		protected readonly BinanceApiLimiter Limiter;
		protected readonly IDebugLogger Logger;

		public BinanceClient(BinanceClientConfig config, BinanceApiLimiter limiter, IDebugLogger logger)
		{
			Config = config;
			Limiter = limiter;
			Logger = logger;
		}
	}
}
