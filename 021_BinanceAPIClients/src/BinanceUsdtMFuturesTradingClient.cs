/*
 * Sends USDT-margined futures trading requests, with each request going through the shared rate
 * limiter under the UsdtFutures limits key and the caller's priority. Every public method builds
 * its query parameters and passes Limiter.ApiCall a lambda that calls the lazily created trading
 * API. Order types that test as conditional are routed to the algo endpoints after
 * TransformToConditional rewrites the parameters. The open-order, order-history and cancel-all
 * methods each start a regular call and an algo call together, wait for both, and merge them with
 * Combine. Config, Logger and Limiter come from the base class and are shared by all calls.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using BinanceAPI.Clients.Abstractions;
using BinanceAPI.Clients.Business;
using BinanceAPI.Clients.Extensions;
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Converters;
using BinanceAPI.Extensions;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;
using Newtonsoft.Json;
using StreamConnectionManager.Abstractions;

namespace BinanceAPI.Clients
{
    public class BinanceUsdtMFuturesTradingClient : BinanceClient, IBinanceTradingClient, IBinanceFuturesTradingClient, IBinanceMultiAssetClient,
        IBinancePlaceMultipleOrdersClient, IBinanceChangeMarginTypeClient, IBinanceSymbolConfigurationClient
    {
        /// <summary>
        /// The constructor only hands its arguments to the base class; no API instance is built
        /// until the first request actually runs.
        /// </summary>
        public BinanceUsdtMFuturesTradingClient(BinanceClientConfig config, BinanceApiLimiter apiLimiter, IDebugLogger logger) : base(config, apiLimiter, logger)
        {
        }

        private IBinanceUsdtMFuturesTradingApi _tradingApi;
        /// <summary>
        /// The API is created on first access from Config and Logger and then cached in
        /// _tradingApi. Every method reads it inside the limiter lambda, so the first creation
        /// happens when the limiter runs that first lambda, not when the method is called.
        /// </summary>
        private IBinanceUsdtMFuturesTradingApi TradingApi
        {
            get { return _tradingApi ?? (_tradingApi = this.CreateTradingApi<IBinanceUsdtMFuturesTradingApi>(Config, Logger)); }
        }

        #region UserDataStream

        /// <summary>
        /// The listen-key calls take no query-parameter object; ping and close pass only the key
        /// string given by the caller.
        /// </summary>
        public Task<BinanceResponse<BinanceListenKey>> CreateListenKeyAsync(BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.CreateListenKeyAsync(cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<object>> PingListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.PingListenKeyAsync(listenKey, cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<object>> CloseListenKeyAsync(string listenKey, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.CloseListenKeyAsync(listenKey, cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        #endregion

        public Task<BinanceResponse<BinanceAccountInformation>> GetAccountInformationAsync(BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // A fresh empty BinanceQueryParams is built each time the lambda runs, so no parameter
            // state carries over between calls.
            return Limiter.ApiCall(() => TradingApi.GetAccountInformationAsync(new BinanceQueryParams(), cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceUserRebatesInfo>> GetUserRebatesInfoAsync(string brokerId, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // Only brokerId comes from the caller; Type is always sent as 1.
            return Limiter.ApiCall(() => TradingApi.GetUserRebatesInfoAsync(new BinanceUserRebatesInfoQueryParams
            {
                BrokerId = brokerId,
                Type = 1
            }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        #region Orders

        /// <summary>
        /// isIsolated reaches only the regular open-orders query; the algo query is built with the
        /// symbol alone.
        /// </summary>
        public async Task<BinanceResponse<BinanceOrder[]>> GetCurrentOpenOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // Both limiter calls are started before anything is awaited, so the two requests can
            // run at the same time, and each one uses its own limiter slot.
            var regtask = Limiter.ApiCall(() => TradingApi.GetCurrentOpenOrdersAsync(new BinanceOpenOrdersQueryParams { Symbol = symbol, IsIsolated = isIsolated },
                    cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);

            var algotask = Limiter.ApiCall(() => TradingApi.GetCurrentOpenAlgoOrdersAsync(new BinanceOpenOrdersQueryParams { Symbol = symbol }, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);

            // Waits for both the regular and the algo order lookups without blocking the calling
            // thread. Cancelling the token ends the returned task instead of returning a partial
            // result, and a fault in either call ends it too.
            await Task.WhenAll(regtask, algotask).WaitAsync(cancellation);

            // Both tasks have already finished here, so these awaits return at once and only the
            // second step, merging through Combine, does real work.
            return BinanceResponse<BinanceOrder[]>.Combine(await regtask, await algotask);
        }

        /// <summary>
        /// The same queryParams instance is passed to both the regular and the algo history calls,
        /// so any change one call makes to it is visible to the other.
        /// </summary>
        public async Task<BinanceResponse<BinanceOrder[]>> GetAllOrdersAsync(BinanceOrdersQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            var regTask = Limiter.ApiCall(() => TradingApi.GetAllOrdersAsync(queryParams, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);

            var algoTask = Limiter.ApiCall(() => TradingApi.GetAllAlgoOrdersAsync(queryParams, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);

            // Same two-source pattern as for open orders: both histories use the same query params
            // and are both awaited before merging.
            await Task.WhenAll(regTask, algoTask).WaitAsync(cancellation);

            return BinanceResponse<BinanceOrder[]>.Combine(await regTask, await algoTask);
        }

        public Task<BinanceResponse<BinanceOrder>> NewOrderAsync(BinanceNewOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // Routing depends only on OrderType. NewOrderAsync keeps OrderType on the parameters,
            // while QueryOrder and CancelOrderAsync clear it.
            if (queryParams.OrderType.IsConditionalOrder())
            {
                // TransformToConditional changes the caller's object right away, before the
                // limiter runs the lambda, so the caller sees the converted parameters after this
                // method returns.
                queryParams.TransformToConditional();
                return Limiter.ApiCall(() => TradingApi.NewAlgoOrderAsync(queryParams, cancellation),
                    new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
            }

            return Limiter.ApiCall(() => TradingApi.NewOrderAsync(queryParams, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceOrder>> QueryOrder(BinanceOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // The routing decision is read first because OrderType is cleared on the next line.
            // Reversing these two steps would make every query go to the regular endpoint.
            var conditional = queryParams.OrderType.IsConditionalOrder();
            // OrderType serves only to pick the endpoint and is cleared on the caller's object, so
            // it is not among the parameters sent with either request.
            queryParams.OrderType = null;
            if (conditional)
            {
                queryParams.TransformToConditional();
                return Limiter.ApiCall(() => TradingApi.QueryAlgoOrderAsync(queryParams, cancellation),
                    new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
            }

            return Limiter.ApiCall(() => TradingApi.QueryOrderAsync(queryParams, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceOrder>> CancelOrderAsync(BinanceCancelOrderQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // This follows the same steps as QueryOrder: the type is saved, cleared, and then used
            // to choose between the algo and regular cancel endpoints.
            var conditional = queryParams.OrderType.IsConditionalOrder();
            queryParams.OrderType = null;
            if (conditional)
            {
                queryParams.TransformToConditional();
                return Limiter.ApiCall(() => TradingApi.CancelAlgoOrderAsync(queryParams, cancellation),
                    new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
            }

            return Limiter.ApiCall(() => TradingApi.CancelOrderAsync(queryParams, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        /// <summary>
        /// Cancelling by an explicit array of order ids goes only to the regular endpoint; no algo
        /// call is made here.
        /// </summary>
        public Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelOrdersAsync(string symbol, long[] orderIdArray, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.CancelOrdersAsync(new BinanceCancelOrdersQueryParams(symbol, orderIdArray), cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public async Task<BinanceResponse<BinanceCancelAllOrdersResult>> CancelAllOrdersAsync(string symbol, bool? isIsolated, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // Each of the two requests builds its own BinanceCancelAllOrdersOnSymbolQueryParams
            // inside its lambda, so the regular and algo calls never share a parameter object.
            var regTask = Limiter.ApiCall(() => TradingApi.CancelAllOrdersAsync(new BinanceCancelAllOrdersOnSymbolQueryParams(symbol)
            {
                IsIsolated = isIsolated
            }, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);

            var algoTask = Limiter.ApiCall(() => TradingApi.CancelAllAlgoOrdersAsync(new BinanceCancelAllOrdersOnSymbolQueryParams(symbol)
            {
                IsIsolated = isIsolated
            }, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);

            // Both cancel-all requests are issued even if one of them fails; both are awaited
            // before any result is read.
            await Task.WhenAll(regTask, algoTask).WaitAsync(cancellation);

            // Combine is invoked on BinanceResponse<BinanceCancelAllOrdersResult>, matching the
            // declared return type of this method.
            return BinanceResponse<BinanceCancelAllOrdersResult>.Combine(await regTask, await algoTask);
        }

        public Task<BinanceResponse<BinanceAccountTrade[]>> GetAccountTradesAsync(BinanceAccountTradesQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.GetAccountTradesAsync(queryParams, cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        /// <summary>
        /// Orders placed as a batch are not checked with IsConditionalOrder, so every entry goes to
        /// the regular batch endpoint just as the caller built it.
        /// </summary>
        public Task<BinanceResponse<BinanceOrder[]>> PlaceMultipleOrdersAsync(BinanceNewOrderQueryParams[] queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() =>
            {
                // Serialization happens inside the lambda, so it runs when the limiter calls the
                // lambda rather than when this method is called. It uses a new settings object
                // built from Config.SerializerSettings with BinanceToStringConverter added.
                var settings = new JsonSerializerSettings(Config.SerializerSettings);
                settings.Converters.Add(new BinanceToStringConverter());
                // The whole array becomes a single JSON string in BatchOrders; two orders, for
                // example, produce one JSON array text holding two objects.
                var parsedOrders = new BinancePlaceMultipleOrdersQueryParams
                {
                    BatchOrders = JsonConvert.SerializeObject(queryParams, settings)
                };
                return TradingApi.PlaceMultipleOrdersAsync(parsedOrders, cancellation);
            }, new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        #endregion

        /// <summary>
        /// Positions, leverage info and position mode each send a new empty BinanceQueryParams and
        /// take nothing from the caller except priority and cancellation.
        /// </summary>
        public Task<BinanceResponse<BinancePosition[]>> GetPositionsAsync(BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.GetPositionsAsync(new BinanceQueryParams(), cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceLeverageInfo[]>> GetLeverageInfoAsync(BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.GetLeverageInfoAsync(new BinanceQueryParams(), cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinancePositionMode>> GetPositionModeAsync(BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.GetPositionModeAsync(new BinanceQueryParams(), cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceResult>> ChangePositionModeAsync(bool isDualSidePosition, BinanceRequestPriority priority,
            CancellationToken cancellation)
        {
            // The boolean goes straight into the BinanceChangePositionModeQueryParams constructor;
            // this method does no checking or conversion.
            return Limiter.ApiCall(() => TradingApi.ChangePositionModeAsync(new BinanceChangePositionModeQueryParams(isDualSidePosition), cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceIncome[]>> GetIncomeHistoryAsync(BinanceIncomeHistoryQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // The caller's queryParams object is passed on without being copied or changed.
            return Limiter.ApiCall(() => TradingApi.GetIncomeHistory(queryParams, cancellation), 
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceLeverage>> ChangeLeverageAsync(string symbol, int leverage, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // Symbol and leverage are copied into the parameters as given; this method does not
            // check the leverage range.
            return Limiter.ApiCall(() => TradingApi.ChangeLeverageAsync(new BinanceChangeLeverageQueryParams
            {
                Symbol = symbol,
                Leverage = leverage
            }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceResult>> ChangeMarginTypeAsync(string symbol, string marginType, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // The margin type is upper-cased with invariant culture inside the lambda, so
            // "isolated" is sent as "ISOLATED". A null marginType throws when the limiter runs the
            // lambda, not when this method is called.
            return Limiter.ApiCall(() => TradingApi.ChangeMarginTypeAsync(new BinanceChangeMarginTypeQueryParams
            {
                Symbol = symbol,
                MarginType = marginType.ToUpperInvariant()
            }, cancellation), new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        #region IBinanceMultiAssetClient

        public Task<BinanceResponse<BinanceAssetIndex[]>> GetAssetIndicesAsync(BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // Asset indices take no query-parameter object, unlike the multi-assets mode calls
            // below.
            return Limiter.ApiCall(() => TradingApi.GetAssetIndicesAsync(cancellation),
            new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceMultiAssetsMode>> GetMultiAssetsModeAsync(BinanceRequestPriority priority, CancellationToken cancellation)
        {
            return Limiter.ApiCall(() => TradingApi.GetMultiAssetsModeAsync(new BinanceQueryParams(), cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        public Task<BinanceResponse<BinanceResult>> ChangeMultiAssetsModeAsync(bool isMultiAssetsModeEnabled, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // The boolean goes straight into the BinanceChangeMultiAssetsModeQueryParams
            // constructor, and the request is limited under the same UsdtFutures key as every
            // other call.
            return Limiter.ApiCall(() => TradingApi.ChangeMultiAssetsModeAsync(new BinanceChangeMultiAssetsModeQueryParams(isMultiAssetsModeEnabled), cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        #endregion

        #region IBinanceSymbolConfigurationClient

        public Task<BinanceResponse<BinanceSymbolConfiguration[]>> GetSymbolsConfigurationAsync(string symbol, BinanceRequestPriority priority, CancellationToken cancellation)
        {
            // The symbol is passed through unchanged into BinanceSymbolConfigurationQueryParams.
            return Limiter.ApiCall(() => TradingApi.GetSymbolsConfiguration(new BinanceSymbolConfigurationQueryParams { Symbol = symbol }, cancellation),
                new BinanceApiCallMetadata(BinanceApiLimitsKey.UsdtFutures, priority), cancellation);
        }

        #endregion
    }
}
