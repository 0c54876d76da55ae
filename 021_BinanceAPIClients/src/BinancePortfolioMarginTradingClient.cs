/*
 * Implements the margin trading, OCO and wallet history client contracts for a portfolio margin
 * account by forwarding each call to one of two lazily built REST APIs. Order placement,
 * cancellation, borrow, repay, OCO, max-borrowable and listen key calls go to the portfolio margin
 * API. Account, order, trade, symbol and history queries go to the margin trading API. Every
 * forwarded call is wrapped in Limiter.ApiCall with a limits key that matches its API:
 * PortfolioMargin for the portfolio API and MarginIP for the trading API. Isolated listen keys and
 * listen tokens are not supported and throw.
 */
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Refit;
using StreamConnectionManager.Abstractions;
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace BinanceAPI.Clients
{
	/// <summary>
	/// The client holds no state of its own beyond the two cached API instances, and Config, Logger
	/// and Limiter come from BinanceClient.
	/// </summary>
	public class BinancePortfolioMarginTradingClient : BinanceClient, IBinanceTradingClient, IBinanceMarginTradingClient, IBinanceOcoClient, IBinanceWalletHistoryClient
	{
		private IBinanceMarginTradingApi? binanceApi;

		/// <summary>
		/// Built on first access from the unchanged Config and then reused for every later call
		/// through this client.
		/// </summary>
		private IBinanceMarginTradingApi TradingApi => binanceApi ??= this.CreateTradingApi<IBinanceMarginTradingApi>(Config, Logger);

		private IBinancePortfolioMarginApi? portfolioApi;

		/// <summary>
		/// The with expression makes a copy of Config with only the base REST endpoint replaced, so
		/// the shared Config and TradingApi keep the original endpoint.
		/// </summary>
		private IBinancePortfolioMarginApi PortfolioApi => portfolioApi ??= this.CreateTradingApi<IBinancePortfolioMarginApi>(Config with { BaseRestEndpoint = "https://papi.binance.com" }, Logger);

		public BinancePortfolioMarginTradingClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, IDebugLogger logger) : base(config, apiLimiter, logger)
		{
		}

		/// <summary>
		/// The listen key comes from the portfolio margin API, so the key and its ping and close
		/// calls all use the PortfolioMargin limits key.
		/// </summary>
		public Task<BinanceResponse<BinanceListenKey>> CreateListenKeyAsync(BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => PortfolioApi.CreateListenKeyAsync(cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<object>> PingListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => PortfolioApi.PingListenKeyAsync(listenKey, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<object>> CloseListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => PortfolioApi.CloseListenKeyAsync(listenKey, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// An empty query-parameter object is sent, so the request carries only what the API
			// layer adds itself.
			return Limiter.ApiCall(() => TradingApi.GetAccountInformationAsync(new(), cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(string brokerId, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => TradingApi.GetUserRebatesInfoAsync(new() { ApiAgentCode = brokerId }, cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		/// <summary>
		/// Both filters are nullable and pass straight into the query object, so null symbol or
		/// isIsolated is left for the API layer to handle.
		/// </summary>
		public Task<BinanceResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(string? symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => TradingApi.GetCurrentOpenOrdersAsync(new() { Symbol = symbol, IsIsolated = isIsolated }, cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => TradingApi.GetAllOrdersAsync(queryParams, cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceOrder>> NewOrderAsync(BinanceNewOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// Orders are placed through the portfolio margin endpoint, but QueryOrder and
			// GetAllOrdersAsync read them back through the margin trading API.
			return Limiter.ApiCall(() => PortfolioApi.NewMarginOrderAsync(queryParams, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceOrder>> QueryOrder(BinanceOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// OrderType is cleared on the caller's own object before the request, and it stays
			// null for the caller after this method returns.
			queryParams.OrderType = null;

			return Limiter.ApiCall(() => TradingApi.QueryOrderAsync(queryParams, cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceOrder>> CancelOrderAsync(BinanceCancelOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// As in QueryOrder, the caller's OrderType is cleared first, and the cancel then goes
			// to the portfolio margin API.
			queryParams.OrderType = null;

			return Limiter.ApiCall(() => PortfolioApi.CancelMarginOrderAsync(queryParams, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// Only the symbol and the optional isIsolated flag are set here. The second
			// constructor argument is always passed as null.
			return Limiter.ApiCall(() => PortfolioApi.CancelAllMarginOrdersAsync(new(symbol, null) { IsIsolated = isIsolated }, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => TradingApi.GetAccountTradesAsync(queryParams, cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceListenToken>> CreateListenTokenAsync(BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// The throw runs when the method is called, before any Task is returned, so callers
			// get the exception directly rather than as a faulted task.
			throw new NotSupportedException();
		}

		public Task<BinanceResponse<BinanceListenToken>> CreateListenTokenAsync(string symbol, bool isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			throw new NotSupportedException();
		}

		public Task<BinanceResponse<BinanceIsolatedMarginSymbol[]>> GetAllIsolatedMarginSymbolsAsync(BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => TradingApi.GetAllIsolatedMarginSymbolsAsync(new(), cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceListenKey>> CreateIsolatedListenKeyAsync(string symbol, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// Isolated listen keys are not available in this client, so this method and the
			// matching ping and close methods below throw NotSupportedException.
			throw new NotSupportedException();
		}

		public Task<BinanceResponse<object>> PingIsolatedListenKeyAsync(string symbol, string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			throw new NotSupportedException();
		}

		public Task<BinanceResponse<object>> CloseIsolatedListenKeyAsync(string symbol, string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			throw new NotSupportedException();
		}

		public Task<BinanceResponse<BinanceIsolatedMarginAccountInformation>> GetIsolatedMarginAccountInformationAsync(BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => TradingApi.GetIsolatedMarginAccountInformationAsync(new(), cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceMaxBorrowable>> GetMaxBorrowableAsync(string asset, string symbol, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// The symbol argument is sent as IsolatedSymbol next to the asset, and the call is
			// counted under the PortfolioMargin key, not MarginIP.
			return Limiter.ApiCall(() => PortfolioApi.GetMaxBorrowableAsync(new() { Asset = asset, IsolatedSymbol = symbol }, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceTransaction>> BorrowAsync(BinanceBorrowQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// The caller's borrow parameters are forwarded unchanged, and RepayAsync below does
			// the same for repayments.
			return Limiter.ApiCall(() => PortfolioApi.MarginBorrowAsync(queryParams, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceTransaction>> RepayAsync(BinanceRepayQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			return Limiter.ApiCall(() => PortfolioApi.MarginRepayAsync(queryParams, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceOCO>> NewOcoAsync(BinanceNewOCOQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// OCO orders are sent to the portfolio margin API, like single orders in
			// NewOrderAsync.
			return Limiter.ApiCall(() => PortfolioApi.NewMarginOcoAsync(queryParams, cancellation), new(BinanceApiLimitsKey.PortfolioMargin, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceDeposit[]>> GetDepositHistoryAsync(long from, long to, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// from and to are copied to StartTime and EndTime without any check, so a reversed or
			// empty range reaches the API as given.
			return Limiter.ApiCall(() => TradingApi.GetDepositHistoryAsync(new() { StartTime = from, EndTime = to }, cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}

		public Task<BinanceResponse<BinanceWithdraw[]>> GetWithdrawHistoryAsync(long from, long to, BinanceRequestPriority priority, CancellationToken cancellation)
		{
			// Uses the same unchecked time window as GetDepositHistoryAsync, sent through the
			// margin trading API under the MarginIP key.
			return Limiter.ApiCall(() => TradingApi.GetWithdrawHistoryAsync(new() { StartTime = from, EndTime = to }, cancellation), new(BinanceApiLimitsKey.MarginIP, priority), cancellation);
		}
	}
}
