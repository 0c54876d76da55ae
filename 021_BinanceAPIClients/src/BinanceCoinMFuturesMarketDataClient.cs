/*
 * Exposes coin-margined futures market data requests, each sent through the shared limiter under
 * the CoinFutures limits key with the caller's priority. Each public method wraps its request in a
 * lambda, so the request is deferred until the limiter invokes that delegate, and the same
 * cancellation token goes both to the request and to the limiter. The API proxy is built from
 * Config on first use and reused afterwards. Only the trades history and aggregated trades calls
 * also send the configured API key.
 */
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;
using StreamConnectionManager.Abstractions;
using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;

namespace BinanceAPI.Clients
{
	public class BinanceCoinMFuturesMarketDataClient : BinanceClient, IBinanceMarketDataClient, IBinanceFuturesMarketDataClient, IBinanceTestConnectivityClient
	{
		/// <summary>
		/// Cached proxy, null until MarketDataApi is first read.
		/// </summary>
		private IBinanceCoinMFuturesMarketDataApi _marketDataApi;
		/// <summary>
		/// Builds the proxy from Config through the CreateMarketDataApi extension on the first
		/// read, stores it in the field and returns that stored instance on every later read.
		/// </summary>
		private IBinanceCoinMFuturesMarketDataApi MarketDataApi
			=> _marketDataApi ?? (_marketDataApi = this.CreateMarketDataApi<IBinanceCoinMFuturesMarketDataApi>(Config));

		/// <summary>
		/// Only hands the dependencies to the base; no proxy is built here, so constructing the
		/// client makes no network setup.
		/// </summary>
		public BinanceCoinMFuturesMarketDataClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, IDebugLogger logger)
			: base(config, apiLimiter, logger)
		{ }

		/// <summary>
		/// The lambda reads MarketDataApi, so the proxy is first created when a delegate like this
		/// one is run by the limiter, not when the method is called.
		/// </summary>
		public Task<BinanceResponse<object>> TestConnectivityAsync(BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.TestConnectivityAsync(cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		public Task<BinanceResponse<BinanceExchangeInfo>> GetExchangeInfoAsync(BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetExchangeInfoAsync(cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		/// <summary>
		/// Symbol and limit are forwarded as given, with no checks in this class.
		/// </summary>
		public Task<BinanceResponse<BinanceOrderBook>> GetOrderBookAsync(string symbol, int limit, BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetOrderBookAsync(symbol, limit, cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		/// <summary>
		/// Start and end are passed on as raw long values, with no conversion or range check here.
		/// </summary>
		public Task<BinanceResponse<BinanceBar[]>> GetCandlestickDataAsync(string symbol, string interval, long start, long end, BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetCandlestickDataAsync(symbol, interval, start, end, cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		public Task<BinanceResponse<BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetPriceTickersAsync(cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		public Task<BinanceResponse<BinanceTicker[]>> GetTickersAsync(BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetTickersAsync(cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		public Task<BinanceResponse<BinanceOrderBookTicker[]>> GetBookTickersAsync(BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetBookTickersAsync(cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		/// <summary>
		/// The query object is built inside the lambda, so it is created only when the limiter runs
		/// the delegate; a null limit is stored as null.
		/// </summary>
		public Task<BinanceResponse<BinanceTrade[]>> GetRecentTradesAsync(string symbol, int? limit, BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetRecentTradesAsync(
					new BinanceTradesQueryParams
					{
						Symbol = symbol,
						Limit = limit
					}, cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		/// <summary>
		/// Unlike recent trades, this adds fromId to the query and sends Config.ApiKey, which is
		/// read when the delegate runs rather than when the method is called.
		/// </summary>
		public Task<BinanceResponse<BinanceTrade[]>> GetTradesHistoryAsync(string symbol, int? limit, long? fromId, BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetTradesHistoryAsync(
					new BinanceTradesQueryParams
					{
						Symbol = symbol,
						Limit = limit,
						FromId = fromId
					},
					Config.ApiKey,
					cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		/// <summary>
		/// The caller's query object is captured by the lambda and passed unchanged, together with
		/// the API key.
		/// </summary>
		public Task<BinanceResponse<BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(BinanceAggregatedTradesQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetAggregatedTradesHistoryAsync(queryParams, Config.ApiKey, cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		/// <summary>
		/// The caller-built query object is passed unchanged, and no API key is sent with it.
		/// </summary>
		public Task<BinanceResponse<BinanceOpenInterestStatistics[]>> GetOpenInterestHistoryAsync(BinanceOpenInterestHistoryQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetOpenInterestHistoryAsync(queryParams, cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		/// <summary>
		/// Same shape as the open interest call: the caller's query object is passed as is, without
		/// the API key.
		/// </summary>
		public Task<BinanceResponse<BinanceFundingRate[]>> GetFundingRateHistoryAsync(BinanceFundingRateHistoryQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetFundingRateHistoryAsync(queryParams, cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);

		/// <summary>
		/// Takes no symbol or query, so the API call receives only the cancellation token.
		/// </summary>
		public Task<BinanceResponse<BinancePremiumIndex[]>> GetPremiumIndicesAsync(BinanceRequestPriority priority, CancellationToken cancellation)
			=> Limiter.ApiCall(
				() => MarketDataApi.GetPremiumIndicesAsync(cancellation),
				new BinanceApiCallMetadata(BinanceApiLimitsKey.CoinFutures, priority),
				cancellation);
	}
}
