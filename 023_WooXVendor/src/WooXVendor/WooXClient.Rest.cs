using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using WooXVendor.API;
using WooXVendor.Constants;
using WooXVendor.REST;
using WooXRequestParams = WooXVendor.Constants.WooX.Api.WooXRequestParams;

namespace WooXVendor
{
    internal partial class WooXWsClient
    {
        /// <summary>
        /// Gets the pending orders.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The pending orders. An empty array if none.</returns>
        internal WooXOrder[] GetPendingOrders(CancellationToken token, out string message) => GetOrders(default, default,
            WooXOrderStatus.Incomplete, default, token, out message);

        /// <summary>
        /// Gets the orders history.
        /// </summary>
        /// <param name="startTime">The start time in UTC.</param>
        /// <param name="endTime">The end time in UTC.</param>
        /// <param name="updateMeta">The callback for the pagination meta.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The orders history. An empty array if none.</returns>
        internal WooXOrder[] GetHistoryOrders(DateTime startTime, DateTime endTime, Action<WooXPaginationMeta?> updateMeta,
                CancellationToken token, out string message) => GetOrders(startTime, endTime, default, updateMeta, token,
                out message);

        /// <summary>
        /// Gets the orders history.
        /// </summary>
        /// <param name="startTime">The nullable start time in UTC.</param>
        /// <param name="endTime">The nullable end time in UTC.</param>
        /// <param name="orderStatus">The nullable order status.</param>
        /// <param name="updateMeta">The nullable callback for the pagination meta.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The orders.</returns>
        private WooXOrder[] GetOrders(DateTime? startTime, DateTime? endTime, WooXOrderStatus? orderStatus, Action<WooXPaginationMeta?>? updateMeta,
            CancellationToken token, out string message)
        {
            // The message holds the error of the last page fetched only, as in the other cursor
            // queries.
            string? error = null;
            var result = QueryCursor(limit =>
            {
                // The orders list is read from the same endpoint that CancelOrders uses with
                // DELETE; the HTTP method alone tells them apart.
                using (WooXSignature param = new(_accountInfo.RestAPI + Constants.WooX.Api.AllPendingOrders, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1))
                {
                    param.Add(Constants.WooX.Api.WooXRequestParams.maxCount, limit);

                    // Pending orders pass the Incomplete status with no time range; history passes
                    // a range with no status.
                    if (orderStatus.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.status, orderStatus.Value.GetEnumMember(), false);

                    if (startTime.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.startT, new DateTimeOffset(startTime.Value).ToUnixTimeMilliseconds());

                    if (endTime.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.endT, new DateTimeOffset(endTime.Value).ToUnixTimeMilliseconds());

                    var req = Get<WooXResponsePageData<WooXOrder[]>>(param, Waiter.GetOrdersWaiter, token);
                    error = req.FormattedError;
                    // The pagination meta is reported after every page, even a failed one, in
                    // which case it may be null.
                    updateMeta?.InvokeSafely(req.Meta);
                    return req;
                }
            }, token);

            message = error!;
            return result;
        }
        /// <summary>
        /// Gets the pending algo orders.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The pending orders. An empty array if none.</returns>
        internal WooXOrderAlgoResult[] GetPendingAlgoOrders(CancellationToken token, out string message) => GetAlgoOrders(default, default,
            WooXOrderStatus.Incomplete, default, token, out message);

        /// <summary>
        /// Gets the algo orders history.
        /// </summary>
        /// <param name="startTime">The start time in UTC.</param>
        /// <param name="endTime">The end time in UTC.</param>
        /// <param name="updateMeta">The callback for the pagination meta.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The orders history. An empty array if none.</returns>
        internal WooXOrderAlgoResult[] GetHistoryAlgoOrders(DateTime startTime, DateTime endTime, Action<WooXPaginationMeta?> updateMeta,
                CancellationToken token, out string message) => GetAlgoOrders(startTime, endTime, default, updateMeta, token,
                out message);

        /// <summary>
        /// Gets the algo orders history.
        /// </summary>
        /// <param name="startTime">The nullable start time in UTC.</param>
        /// <param name="endTime">The nullable end time in UTC.</param>
        /// <param name="orderStatus">The nullable order status.</param>
        /// <param name="updateMeta">The nullable callback for the pagination meta.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The orders.</returns>
        private WooXOrderAlgoResult[] GetAlgoOrders(DateTime? startTime, DateTime? endTime, WooXOrderStatus? orderStatus, Action<WooXPaginationMeta?>? updateMeta,
            CancellationToken token, out string message)
        {
            string? error = null;
            var result = QueryCursor(limit =>
            {
                // Algo orders use their own time parameter names, which differ from the ones used
                // for normal orders.
                using (WooXSignature param = new(_accountInfo.RestAPI + Constants.WooX.Api.AlgoOrders, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1))
                {
                    param.Add(Constants.WooX.Api.WooXRequestParams.maxCount, limit);

                    if (orderStatus.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.status, orderStatus.Value.GetEnumMember(), false);

                    if (startTime.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.algoStartT, new DateTimeOffset(startTime.Value).ToUnixTimeMilliseconds());

                    if (endTime.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.algoEndT, new DateTimeOffset(endTime.Value).ToUnixTimeMilliseconds());

                    // The page data sits one level deeper here, so the meta and rows are read from
                    // Result, and a failed request returns a null page to QueryCursor.
                    var req = Get<WooXResponseData<WooXResponseRowsData<WooXOrderAlgoResult[]>>>(param, Waiter.GetAlgoOrdersWaiter, token);
                    error = req.FormattedError;
                    updateMeta?.InvokeSafely(req.Result?.Meta);
                    return req.Result;
                }
            }, token);

            message = error!;
            return result;
        }

        /// <summary>
        /// Gets the recent trades.
        /// </summary>
        /// <param name="startTime">The start time in UTC.</param>
        /// <param name="endTime">The end time in UTC.</param>
        /// <param name="updateMeta">The callback for the pagination meta.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The recent trades. An empty array if none.</returns>
        internal WooXTrade[] GetMyTrades(DateTime startTime, DateTime endTime, Action<WooXPaginationMeta?> updateMeta, CancellationToken token, out string message)
        {
            string? error = null;
            var result = QueryCursor(limit =>
            {
                using (WooXSignature param = new(_accountInfo.RestAPI + Constants.WooX.Api.TradeHistory, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1))
                {
                    // Both ends of the range are required here, unlike the other history queries,
                    // and each becomes Unix milliseconds from a value meant to be in UTC.
                    param
                        .Add(WooXRequestParams.startT, new DateTimeOffset(startTime).ToUnixTimeMilliseconds())
                        .Add(WooXRequestParams.endT, new DateTimeOffset(endTime).ToUnixTimeMilliseconds())
                        .Add(WooXRequestParams.maxCount, limit);

                    var response = Get<WooXResponsePageData<WooXTrade[]>>(param, Waiter.GetUserTradesWaiter, token);
                    error = response.FormattedError;

                    // The meta is reported only for a successful page that carries it, unlike the
                    // order queries, which report it always.
                    if (response.IsSuccess && response.Meta != null)
                        updateMeta?.InvokeSafely(response.Meta);

                    return response;
                }
            }, token);

            message = error!;
            return result;
        }

        /// <summary>
        /// Gets the positions.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The positions. An empty array if none.</returns>
        internal WooXPositionInfo[] GetPositions(CancellationToken token, out string message)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.Positions, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv3);
            // The positions sit two levels down in the response; a missing level at either depth
            // gives an empty array, never null.
            var response = Get<WooXResponseData<WooXPositionsData<WooXPositionInfo[]>>>(param, Waiter.GetPositionsWaiter, token);
            message = response.FormattedError;
            return response.Result?.Result ?? Array.Empty<WooXPositionInfo>();
        }

        /// <summary>
        /// Gets the account information.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The account information.</returns>
        public WooXAccountDetails? GetAccountInfo(CancellationToken token, out string message)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.AccountInfo, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv3);
            var response = Get<WooXResponseData<WooXAccountDetails>>(param, Waiter.GetAccountInfoWaiter, token);
            message = response.FormattedError;
            // Null when the request failed or the result was absent; the message then carries the
            // reason.
            return response.Result;
        }

        /// <summary>
        /// Gets the current holdings.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The current holdings. An empty array if none.</returns>
        public WooXHolding[] GetCurrentHoldings(CancellationToken token, out string message)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.Holdings, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv3);
            // Holdings are wrapped twice in the same response type; an empty array is returned
            // when either level is missing.
            var response = Get<WooXResponseData<WooXResponseData<WooXHolding[]>>>(param, Waiter.GetCurrentHoldingWaiter, token);
            message = response.FormattedError;
            return response.Result?.Result ?? Array.Empty<WooXHolding>();
        }

        /// <summary>
        /// Gets the futures information.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The futures information. An empty array if none.</returns>
        internal WooXFuturesInfo[] GetFuturesInfo(CancellationToken token, out string message)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.FuturesInfo, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1);
            var response = Get<WooXResponseData<WooXFuturesInfo[]>>(param, Waiter.GetFuturesInfoWaiter, token);
            message = response.FormattedError;
            return response.Result ?? Array.Empty<WooXFuturesInfo>();
        }

        /// <summary>
        /// Updates the account mode.
        /// </summary>
        /// <param name="accountMode">The account mode.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>True if succeeded, otherwise False.</returns>
        internal bool UpdateAccountMode(WooXAccountMode accountMode, CancellationToken token, out string message)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.AccountMode, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1);
            // Account mode, position mode and leverage are POSTs under API v1, so their body is
            // form encoded by CreateContent.
            param
                .Add(WooXRequestParams.accountMode, accountMode.GetEnumMember(), false);

            var response = Post<WooXResponseData>(param, Waiter.UpdateAccountModeWaiter, token);
            message = response.FormattedError;
            return response.IsSuccess;
        }

        /// <summary>
        /// Updates the account position mode.
        /// </summary>
        /// <param name="positionMode">The account position mode.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>True if succeeded, otherwise False.</returns>
        internal bool UpdatePositionMode(WooXAccountPositionMode positionMode, CancellationToken token, out string message)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.PositionMode, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1);
            param
                .Add(WooXRequestParams.accountPositionMode, positionMode.GetEnumMember(), false);

            var response = Post<WooXResponseData>(param, Waiter.UpdateAccountPositionModeWaiter, token);
            message = response.FormattedError;
            return response.IsSuccess;
        }

        /// <summary>
        /// Updates the leverage.
        /// </summary>
        /// <param name="leverage">The leverage.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>True if succeeded, otherwise False.</returns>
        internal bool UpdateLeverage(double leverage, CancellationToken token, out string message)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.Leverage, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1);
            param
                .Add(WooXRequestParams.leverage, leverage);

            var response = Post<WooXResponseData>(param, Waiter.UpdateLeverageWaiter, token);
            message = response.FormattedError;
            return response.IsSuccess;
        }

        /// <summary>
        /// Gets the transfer history.
        /// </summary>
        /// <param name="startTime">The start time.</param>
        /// <param name="endTime">The end time.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The transfer history. An empty array if none.</returns>
        internal WooXTransferHistory[] GetTransferHistory(DateTime? startTime, DateTime? endTime, CancellationToken token, out string message)
        {
            // Transfers are read from the asset history endpoint with only a time range, so the
            // rows are whatever that endpoint returns for the account.
            string? error = null;
            var result = QueryCursor(limit =>
            {
                using (WooXSignature param = new(_accountInfo.RestAPI + Constants.WooX.Api.AssetHistory, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1))
                {
                    param.Add(Constants.WooX.Api.WooXRequestParams.maxCount, limit);

                    if (startTime.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.startT, new DateTimeOffset(startTime.Value).ToUnixTimeMilliseconds());

                    if (endTime.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.endT, new DateTimeOffset(endTime.Value).ToUnixTimeMilliseconds());

                    var req = Get<WooXResponsePageData<WooXTransferHistory[]>>(param, Waiter.GetTransferHistoryWaiter, token);
                    error = req.FormattedError;
                    return req;
                }
            }, token);

            message = error!;
            return result!;
        }

        /// <summary>
        /// Sends an order.
        /// </summary>
        /// <param name="request">The order send request data.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        internal WooXOrderResponseData SendOrder(WooXSendOrderRequest request, CancellationToken token)
        {
            // The request flag alone picks the route: algo orders go to the API v3 endpoint with a
            // JSON body, normal orders to API v1 with a form body.
            return request.IsAlgoOrdersRequest ? SendAlgoOrder(request, token) : SendNormalOrder(request, token);
        }

        /// <summary>
        /// Sends a normal order.
        /// </summary>
        /// <param name="request">The order send request data.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        private WooXOrderResponseData SendNormalOrder(WooXSendOrderRequest request, CancellationToken token)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.Order, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1);
            // Symbol, side, type and broker id are always sent; the remaining fields are added
            // only when set.
            param
                .Add(WooXRequestParams.symbol, request.Symbol, false)
                .Add(WooXRequestParams.orderSide, request.Side.GetEnumMember(), false)
                .Add(WooXRequestParams.orderType, request.Type.GetEnumMember(), false)
                .Add(WooXRequestParams.orderBrokerId, WooX.Common.BrokerId, false);

            // Comparing a nullable with default is the same as checking HasValue, so a set value
            // of zero is still sent.
            if (request.Price != default)
                param.Add(WooXRequestParams.orderPrice, request.Price.Value);

            if (request.OrderQuantity != default)
                param.Add(WooXRequestParams.orderQuantity, request.OrderQuantity.Value);

            if (request.OrderAmount != default)
                param.Add(WooXRequestParams.orderAmount, request.OrderAmount.Value);

            if (request.VisibleQuantity != default)
                param.Add(WooXRequestParams.orderVisibleQuantity, request.VisibleQuantity.Value);

            if (request.ReduceOnly != default)
                param.Add(WooXRequestParams.orderReduceOnly, request.ReduceOnly.Value);

            if (!string.IsNullOrEmpty(request.OrderTag))
                param.Add(WooXRequestParams.orderTag, request.OrderTag!, false);

            if (request.PositionMode.HasValue)
                param.Add(WooXRequestParams.positionMode, request.PositionMode.Value.GetEnumMember(), false);

            return Post<WooXSendResponseData>(param, Waiter.SendOrderWaiter, token);
        }

        /// <summary>
        /// Sends an algo order.
        /// </summary>
        /// <param name="request">The order send request data.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        private WooXOrderResponseData SendAlgoOrder(WooXSendOrderRequest request, CancellationToken token)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.AlgoOrder, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv3);
            // In the algo form of the request every field, side and type included, is optional;
            // the server checks which combinations are allowed.
            param
                .Add(WooXRequestParams.symbol, request.Symbol, false)
                .Add(WooXRequestParams.algoBrokerId, WooX.Common.BrokerId, false);

            if (request.Side.HasValue)
                param.Add(WooXRequestParams.orderSide, request.Side.GetEnumMember(), false);

            if (request.Type.HasValue)
                param.Add(WooXRequestParams.type, request.Type.GetEnumMember(), false);

            if (request.TriggerPrice.HasValue)
                param.Add(WooXRequestParams.triggerPrice, request.TriggerPrice.Value);

            if (request.OrderCombinationType.HasValue)
                param.Add(WooXRequestParams.orderCombinationType, request.OrderCombinationType.GetEnumMember(), false);

            if (request.AlgoType.HasValue)
                param.Add(WooXRequestParams.algoType, request.AlgoType.GetEnumMember(), false);

            if (request.OrderQuantity.HasValue)
                param.Add(WooXRequestParams.quantity, request.OrderQuantity.Value);

            if (request.OrderAmount.HasValue)
                param.Add(WooXRequestParams.amount, request.OrderAmount.Value);

            if (request.ReduceOnly.HasValue)
                param.Add(WooXRequestParams.reduceOnly, request.ReduceOnly.Value);

            if (request.Price.HasValue)
                param.Add(WooXRequestParams.price, request.Price.Value);

            if (!string.IsNullOrEmpty(request.OrderTag))
                param.Add(WooXRequestParams.algoOrderTag, request.OrderTag!, false);

            if (request.VisibleQuantity.HasValue)
                param.Add(WooXRequestParams.visibleQuantity, request.VisibleQuantity.Value);

            if (request.CallbackValue.HasValue)
                param.Add(WooXRequestParams.callbackValue, request.CallbackValue.Value);

            if (request.ActivatedPrice.HasValue)
                param.Add(WooXRequestParams.activatedPrice, request.ActivatedPrice.Value);

            // The request's position mode value is sent under the position side name here, while
            // normal orders send it as position mode.
            if (request.PositionMode.HasValue)
                param.Add(WooXRequestParams.positionSide, request.PositionMode.GetEnumMember(), false);

            // Child orders are built only for positional stop loss and take profit; for any other
            // algo type the list is ignored.
            if (request.AlgoType == WooXAlgoOrderType.PositionalSlTp && request.ChildOrders != null)
            {
                List<WooXSignature> childOrders = [];
                foreach (var childOrder in request.ChildOrders)
                {
                    // Each child is a reduce-only market order with its own side and trigger
                    // price; the child signature objects are used only as holders for the body
                    // values and are not disposed here.
                    childOrders.Add(new WooXSignature(_accountInfo.RestAPI + WooX.Api.AlgoOrder, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv3)
                        .Add(WooXRequestParams.algoType, childOrder.AlgoType.GetEnumMember(), false)
                        .Add(WooXRequestParams.type, Constants.WooX.Common.OrderType.Market, false)
                        .Add(WooXRequestParams.orderSide, childOrder.Side.GetEnumMember(), false)
                        .Add(WooXRequestParams.reduceOnly, true)
                        .Add(WooXRequestParams.triggerPrice, childOrder.TriggerPrice));
                }

                // The list of child parameter sets goes into the JSON body as a nested array.
                param.Add(WooXRequestParams.childOrders, childOrders);
            }

            return Post<WooXSendAlgoResponseData>(param, Waiter.SendAlgoOrderWaiter, token);
        }

        /// <summary>
        /// Cancels an order.
        /// </summary>
        /// <param name="request">The order cancel request data.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        internal WooXResponseData CancelOrder(WooXCancelOrderRequest request, CancellationToken token)
        {
            // The null-forgiving operator on the flag has no effect on the choice; a true flag
            // routes to the algo cancel.
            return request.IsAlgoOrderRequest! ? CancelAlgoOrder(request, token) : CancelNormalOrders(request, token);
        }

        /// <summary>
        /// Cancels a normal order.
        /// </summary>
        /// <param name="request">The order cancel request data.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        private WooXResponseData CancelNormalOrders(WooXCancelOrderRequest request, CancellationToken token)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.Order, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1);
            param
                .Add(WooXRequestParams.symbol, request.Symbol, false)
                .Add(WooXRequestParams.orderId, request.OrderId, false);

            return Delete<WooXResponseData<object>>(param, Waiter.CancelOrderWaiter, token);
        }

        /// <summary>
        /// Cancels an algo order.
        /// </summary>
        /// <param name="request">The order cancel request data.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        private WooXResponseData CancelAlgoOrder(WooXCancelOrderRequest request, CancellationToken token)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.AlgoOrderId + request.OrderId, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1);
            param
                .Add(WooXRequestParams.orderId, request.OrderId, false);

            return Delete<WooXResponseData<object>>(param, Waiter.CancelAlgoOrderWaiter, token);
        }

        /// <summary>
        /// Cancels all normal orders which matches the specified symbol.
        /// </summary>
        /// <param name="request">The order cancel request data.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        internal WooXResponseData CancelOrders(WooXCancelOrderRequest request, CancellationToken token)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.AllPendingOrders, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1);
            // Cancelling every normal order for a symbol uses DELETE on the same endpoint that
            // lists orders.
            param
                .Add(WooXRequestParams.symbol, request.Symbol, false);

            return Delete<WooXResponseData<object>>(param, Waiter.CancelOrdersWaiter, token);
        }

        /// <summary>
        /// Cancels all algo orders which matches the specified symbol.
        /// </summary>
        /// <param name="request">The order cancel request data.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        internal WooXResponseData CancelAlgoOrders(WooXCancelOrderRequest request, CancellationToken token)
        {
            using WooXSignature param = new(_accountInfo.RestAPI + WooX.Api.AlgoOrderSymbol + request.Symbol, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv3);
            // The symbol is both in the path and in the JSON body of this API v3 request.
            param
                .Add(WooXRequestParams.symbol, request.Symbol, false);

            return Delete<WooXResponseData<object>>(param, Waiter.CancelAlgoOrdersWaiter, token);
        }

        /// <summary>
        /// Sends a GET request.
        /// </summary>
        /// <param name="param">The request parameters.</param>
        /// <param name="waiter">The rate limit waiter.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        protected T Get<T>(WooXSignature param, Waiter waiter, CancellationToken token) where T : WooXResponseData, new()
        {
            // Each request builds its own client so the signature headers match this one call; the
            // final argument passed to Execute is the same for all three verbs.
            return Execute<T>(() =>
            {
                using var client = CreateHttpClient(param, HttpMethod.Get);
                // Only the headers are awaited before returning, and the body is read later; the
                // blocking Result call ties up the calling thread until then.
                return client.GetAsync(param.UrlAndQuery, HttpCompletionOption.ResponseHeadersRead, token).Result;
            }, waiter, token, true);
        }

        /// <summary>
        /// Sends a POST request.
        /// </summary>
        /// <param name="param">The request parameters.</param>
        /// <param name="waiter">The rate limit waiter.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        protected T Post<T>(WooXSignature param, Waiter waiter, CancellationToken token) where T : WooXResponseData, new()
        {
            return Execute<T>(() =>
            {
                using var client = CreateHttpClient(param, HttpMethod.Post);
                using var content = CreateContent(param);
                // POST sends to the URL without query, so all parameters travel in the body built
                // by CreateContent.
                return client.PostAsync(param.Url, content, token).Result;
            }, waiter, token, true);
        }

        /// <summary>
        /// Sends a DELETE request.
        /// </summary>
        /// <param name="param">The request parameters.</param>
        /// <param name="waiter">The rate limit waiter.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response.</returns>
        protected T Delete<T>(WooXSignature param, Waiter waiter, CancellationToken token) where T : WooXResponseData, new()
        {
            return Execute<T>(() =>
            {
                using var client = CreateHttpClient(param, HttpMethod.Delete);
                using var content = CreateContent(param);

                // DELETE is sent as a hand-built request because the body has to go with it; the
                // content is disposed when this lambda returns, after the response is back.
                var request = new HttpRequestMessage()
                {
                    Content = content,
                    Method = HttpMethod.Delete,
                    RequestUri = new(param.Url)
                };

                return client.SendAsync(request, token).Result;
            }, waiter, token, true);
        }

        /// <summary>
        /// Creates an HTTP client with the authentication headers.
        /// </summary>
        /// <param name="param">The request parameters.</param>
        /// <param name="method">The HTTP method.</param>
        /// <returns>The HTTP client.</returns>
        private HttpClient CreateHttpClient(WooXSignature param, HttpMethod method)
        {
            // The timestamp header and the signature share one reading, so the signature always
            // covers the exact value sent.
            var timestamp = Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds();

            var client = new HttpClient();
            // Turning off the continue handshake sends the body straight away instead of waiting
            // for the server's go-ahead.
            client.DefaultRequestHeaders.ExpectContinue = false;
            client.DefaultRequestHeaders.Add(Constants.WooX.Api.Header.ApiKey, _accountInfo.ApiKey);
            client.DefaultRequestHeaders.Add(Constants.WooX.Api.Header.Signature, param.Calculate(timestamp, method));
            client.DefaultRequestHeaders.Add(Constants.WooX.Api.Header.Timestamp, timestamp.ToString());
            return client;
        }

        /// <summary>
        /// Creates the request content. JSON for API v3, otherwise form url encoded.
        /// </summary>
        /// <param name="param">The request parameters.</param>
        /// <returns>The request content.</returns>
        private HttpContent CreateContent(WooXSignature param)
        {
            // API v3 bodies are JSON built with the shared serializer settings; every other
            // version is sent form url encoded.
            if (param.Version == IWooXRequestParam.RequestVersion.APIv3)
                return new StringContent(JsonConvert.SerializeObject(param.GetBody(), JsonSerializerSettings), Encoding.UTF8, Constants.WooX.Api.JsonMediaType);

            return new FormUrlEncodedContent(param.GetParameters());
        }
    }
}
