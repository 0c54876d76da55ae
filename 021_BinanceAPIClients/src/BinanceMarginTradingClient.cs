/*
 * Exposes margin trading, isolated margin, borrow and repay, OCO and deposit or withdrawal history
 * calls, each routed through the shared rate limiter inherited from BinanceClient. Every method
 * builds or forwards query parameters, wraps the matching TradingApi call in a lambda, and passes
 * it to Limiter.ApiCall with metadata naming a limit key and the caller's priority, plus the
 * cancellation token. NewOrderAsync, BorrowAsync, RepayAsync and NewOcoAsync charge the
 * MarginUserId key, and every other limited call charges MarginIP. The listen key methods throw
 * NotSupportedException, so user streams here use listen tokens instead.
 */
using System;
using System.Threading.Tasks;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Newtonsoft.Json;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Clients
{
    public class BinanceMarginTradingClient :
        BinanceClient,

        IBinanceTradingClient,
        IBinanceMarginTradingClient,
        IBinanceOcoClient,
        IBinanceWalletHistoryClient
    {
        /// <summary>
        /// Built on first access through the CreateTradingApi extension from the inherited Config
        /// and Logger, then cached in tradingApi so that later calls reuse the same instance.
        /// </summary>
        private IBinanceMarginTradingApi TradingApi => tradingApi ?? (tradingApi = this.CreateTradingApi<IBinanceMarginTradingApi>(Config, Logger));
        private IBinanceMarginTradingApi tradingApi;

        /// <summary>
        /// Stores nothing itself; Limiter, Config and Logger used by the methods below come from
        /// the base class set up here.
        /// </summary>
        public BinanceMarginTradingClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, IDebugLogger logger)
            : base(config, apiLimiter, logger)
        {
        }

        #region User Stream Options

        public Task<BinanceResponse<BinanceListenToken>> CreateListenTokenAsync(BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // The request is only sent when Limiter.ApiCall invokes the lambda, which lets the
            // limiter hold it back according to the MarginIP budget and the given priority.
            return Limiter.ApiCall(() => TradingApi.CreateListenTokenAsync(cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        /// <summary>
        /// Overload for a margin account tied to one symbol; symbol and isIsolated are forwarded
        /// unchanged to the API.
        /// </summary>
        public Task<BinanceResponse<BinanceListenToken>> CreateListenTokenAsync(string symbol, bool isIsolated, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.CreateListenTokenAsync(symbol, isIsolated, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }
        
        /// <summary>
        /// Throws synchronously instead of returning a faulted task, so callers see the exception
        /// at the call itself rather than when awaiting.
        /// </summary>
        public Task<BinanceResponse<BinanceListenKey>> CreateListenKeyAsync(BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Same synchronous NotSupportedException as CreateListenKeyAsync; listen tokens are not
        /// pinged through this method.
        /// </summary>
        public Task<BinanceResponse<object>> PingListenKeyAsync(string listenKey, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Also throws NotSupportedException before any task exists.
        /// </summary>
        public Task<BinanceResponse<object>> CloseListenKeyAsync(string listenKey, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            throw new NotSupportedException();
        }

        #endregion

        #region Trading endpoints

        public Task<BinanceResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // An empty BinanceQueryParams is sent because this endpoint needs no parameters beyond
            // those the params type supplies itself.
            return Limiter.ApiCall(() => TradingApi.GetAccountInformationAsync(new BinanceQueryParams(), cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(string brokerId, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // The caller's brokerId is sent as ApiAgentCode; no other field is set.
            return Limiter.ApiCall(() => TradingApi.GetUserRebatesInfoAsync(new BinanceUserRebatesInfoQueryParams { ApiAgentCode = brokerId }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // isIsolated is nullable and is copied as given, so null leaves IsIsolated unset on
            // the params object.
            return Limiter.ApiCall(() => TradingApi.GetCurrentOpenOrdersAsync(new BinanceOpenOrdersQueryParams { Symbol = symbol, IsIsolated = isIsolated }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.GetAllOrdersAsync(queryParams, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        /// <summary>
        /// Placing an order charges the MarginUserId limit rather than MarginIP, so order traffic
        /// and read traffic are throttled by separate budgets.
        /// </summary>
        public Task<BinanceResponse<BinanceOrder>> NewOrderAsync(BinanceNewOrderQueryParams queryParams, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.NewOrderAsync(queryParams, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginUserId, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceOrder>> QueryOrder(BinanceOrderQueryParams queryParams, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // Clears OrderType on the caller's own params object before sending, so the caller
            // sees it null after this returns; OrderType is never sent for this query.
            queryParams.OrderType = null;
            return Limiter.ApiCall(() => TradingApi.QueryOrderAsync(queryParams, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceOrder>> CancelOrderAsync(BinanceCancelOrderQueryParams queryParams, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // As in QueryOrder, OrderType is cleared on the passed instance before the cancel
            // request is built.
            queryParams.OrderType = null;
            return Limiter.ApiCall(() => TradingApi.CancelOrderAsync(queryParams, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // The symbol goes through the params constructor and IsIsolated through the
            // initializer; null isIsolated is passed through as is.
            return Limiter.ApiCall(() => TradingApi.CancelAllOrdersAsync(new BinanceCancelAllOrdersOnSymbolQueryParams(symbol) { IsIsolated = isIsolated}, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // The caller's params object is forwarded unchanged, so paging and time filters are
            // whatever the caller set.
            return Limiter.ApiCall(() => TradingApi.GetAccountTradesAsync(queryParams, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        #endregion

        #region Isolated Margin Account Endpoints

        public Task<BinanceResponse<BinanceIsolatedMarginSymbol[]>> GetAllIsolatedMarginSymbolsAsync(BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // Takes no parameters from the caller and sends an empty BinanceQueryParams, charged
            // to MarginIP.
            return Limiter.ApiCall(() => TradingApi.GetAllIsolatedMarginSymbolsAsync(new BinanceQueryParams(), cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceIsolatedMarginAccountInformation>> GetIsolatedMarginAccountInformationAsync(BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // Same empty params pattern as GetAllIsolatedMarginSymbolsAsync; the response
            // describes isolated margin accounts.
            return Limiter.ApiCall(() => TradingApi.GetIsolatedMarginAccountInformationAsync(new BinanceQueryParams(), cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceMaxBorrowable>> GetMaxBorrowableAsync(string asset, string symbol, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // symbol is sent as IsolatedSymbol, so passing a symbol asks for the isolated
            // account's limit while asset names the coin to borrow.
            return Limiter.ApiCall(() => TradingApi.GetMaxBorrowableAsync(new BinanceMaxBorrowQueryParams { Asset = asset, IsolatedSymbol = symbol}, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        #endregion

        #region Borrow and Repay Endpoints
        /// <summary>
        /// Borrowing moves funds, so, like NewOrderAsync, it charges MarginUserId.
        /// </summary>
        public Task<BinanceResponse<BinanceTransaction>> BorrowAsync(BinanceBorrowQueryParams queryParams, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.BorrowAsync(queryParams, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginUserId, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceTransaction>> RepayAsync(BinanceRepayQueryParams queryParams, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // Repay is charged to the same MarginUserId budget as BorrowAsync; the params object
            // is forwarded unchanged.
            return Limiter.ApiCall(() => TradingApi.RepayAsync(queryParams, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginUserId, priority), cancellation);
        }
        #endregion

        #region OCO endpoint

        public Task<BinanceResponse<BinanceOCO>> NewOcoAsync(BinanceNewOCOQueryParams queryParams, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // OCO placement creates orders and therefore uses the MarginUserId key like
            // NewOrderAsync.
            return Limiter.ApiCall(() => TradingApi.NewOcoAsync(queryParams, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginUserId, priority), cancellation);
        }

        #endregion

        #region Wallet Withdraw History

        public Task<BinanceResponse<BinanceDeposit[]>> GetDepositHistoryAsync(long from, long to, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // from and to are copied straight into StartTime and EndTime with no range check, so
            // their units and order are whatever the params type and endpoint expect.
            return Limiter.ApiCall(() => TradingApi.GetDepositHistoryAsync(new BinanceDepositHistoryQueryParams { StartTime = from, EndTime = to }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceWithdraw[]>> GetWithdrawHistoryAsync(long from, long to, BinanceRequestPriority priority, System.Threading.CancellationToken cancellation)
        {
            // Mirrors GetDepositHistoryAsync with a withdraw params type; both history calls are
            // charged to MarginIP.
            return Limiter.ApiCall(() => TradingApi.GetWithdrawHistoryAsync(new BinanceWithdrawHistoryQueryParams { StartTime = from, EndTime = to }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.MarginIP, priority), cancellation);
        }

        #endregion
    }
}
