using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO.Compression;
using System.Net.Http;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using WooXVendor.API;
using WooXVendor.Common.ConnectorManager;

namespace WooXVendor
{
    internal partial class WooXWsClient : WooXClientBase, IWooXOrderUpdateClient, IWooXBalanceUpdateClient
    {
        private readonly WooXAccountInfo _accountInfo;
        private readonly WooXWsConnector _wsConnector;
        private readonly StreamConnectionManager.Abstractions.IStreamConnectionManager _connectionManager;

        /// <summary>
        /// Occurs when a balance update has been received.
        /// </summary>
        internal event WooXBalanceUpdateHandler? BalanceUpdate;

        /// <summary>
        /// Occurs when an algo order update has been received.
        /// </summary>
        internal event WooXAlgoOrderUpdateHandler? AlgoOrderUpdate;

        /// <summary>
        /// Occurs when a position update has been received.
        /// </summary>
        internal event WooXPositionUpdateHandler? PositionUpdate;

        /// <summary>
        /// Occurs when an order update has been received.
        /// </summary>
        internal event WooXOrderUpdateHandler? OrderUpdate;

        /// <summary>
        /// Occurs when an execution report has been received.
        /// </summary>
        internal event WooXExecutionReportHandler? ExecutionReportUpdate;

        /// <summary>
        /// Gets the ping time.
        /// </summary>
        internal override TimeSpan PingTime => _connectionManager.Ping;

        /// <summary>
        /// Wires one exchange account to a shared stream connection manager and registers this
        /// instance as the listener for its private topics; the manager is told never to reconnect
        /// on its own, so a dropped stream ends the session through OnDisconnect.
        /// </summary>
        public WooXWsClient(WooXAccountInfo accountInfo) : base(accountInfo)
        {
            _accountInfo = accountInfo;
            // The connector id joins the application id with a fixed suffix, so two accounts from
            // the same application share a connector identity only if that suffix matches too.
            _wsConnector = new WooXWsConnector(accountInfo.ApplicationId + Constants.WooX.Api.Ws.WsId);
            // The limits, the ten second ping period and the adapter factory are fixed here at
            // construction; OnCreateAdapter is called later by the manager, so it must not rely on
            // state set after this constructor returns.
            _connectionManager = StreamConnectionManager.StreamConnectionManagerFactory.RegisterListener(_wsConnector,
                new StreamConnectionManager.Models.StreamConnectionManagerConfig
                {
                    Endpoint = accountInfo.TradingWs,
                    Limits = new StreamConnectionManager.Models.StreamConnectionManagerLimits(50, 50, 1),
                    PingPeriod = TimeSpan.FromSeconds(10),
                    IsReconnectionAllowedPredicate = _ => false,
                    StreamAdapterFactory = OnCreateAdapter
                });
        }

        /// <summary>
        /// Handles a connect.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The message to be updated if there is an error.</param>
        /// <returns>False if cancelled or error, otherwise True.</returns>
        internal override bool OnConnect(CancellationToken token, out string message)
        {
            // The base class runs first; the message it sets is always overwritten by the
            // authentication step below.
            base.OnConnect(token, out message);

            // Handlers are attached before authentication so that log lines, errors and a
            // disconnect raised during sign-in already reach this client.
            _connectionManager.Log += OnLog;
            _connectionManager.Error += OnError;
            _connectionManager.StreamConnectionDisconnected += OnDisconnect;

            // A failed sign-in returns before DataReceived is attached, so no account update can
            // be handled on a stream that was never authenticated.
            if (!OnAuthenticate(token, out message))
                return false;

            _wsConnector.DataReceived += OnDataReceived;

            // The result comes from IsConnected rather than from the sign-in result, so a sign-in
            // that succeeded can still report false if the connection dropped in between.
            return IsConnected;
        }

        /// <summary>
        /// Handles a disconnect.
        /// </summary>
        internal override void OnDisconnect()
        {
            // The null checks let this run from a partly built object; it is also the handler for
            // StreamConnectionDisconnected, so it can run more than once, and removing a handler
            // that is not attached does nothing.
            if (_connectionManager is not null)
            {
                _connectionManager.Error -= OnError;
                _connectionManager.Log -= OnLog;
                _connectionManager.StreamConnectionDisconnected -= OnDisconnect;
            }

            if (_wsConnector is not null)
            {
                _wsConnector.DataReceived -= OnDataReceived;
                // Unregistering the connector frees its slot in the shared manager; after this the
                // same connector cannot subscribe again without a new registration.
                StreamConnectionManager.StreamConnectionManagerFactory.UnregisterListener(_wsConnector);
            }

            base.OnDisconnect();
        }

        /// <summary>
        /// Handles an authenticate.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The message to be updated if there is an error.</param>
        /// <returns>False if cancelled or error, otherwise True.</returns>
        private bool OnAuthenticate(CancellationToken token, out string message)
        {
            // The same millisecond timestamp is sent in the request and fed into the signature, so
            // both must come from this single reading.
            var timestamp = Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds();

            // Sign-in signs an empty path with the GET method; the signature holds the secret key
            // and is disposed once the request has been answered.
            using (WooXSignature authParam = new(string.Empty, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1))
            {
                var authRequest = new WooXWsRequest
                {
                    Id = Constants.WooX.Api.Ws.Common.Command.Auth,
                    Event = Constants.WooX.Api.Ws.Common.Command.Auth,
                    Params = new Dictionary<string, object>
                    {
                        [Constants.WooX.Api.Ws.Common.Field.ApiKey] = _accountInfo.ApiKey,
                        [Constants.WooX.Api.Ws.Common.Field.Signature] = authParam.Calculate(timestamp, HttpMethod.Get),
                        [Constants.WooX.Api.Ws.Common.Field.Timestamp] = timestamp
                    }
                };

                // The call blocks until the response arrives or the token is cancelled.
                var response = SendWsRequest<object>(authRequest, token);
                if (response is not null)
                {
                    // The error text is passed on even on success, so callers read the result flag
                    // rather than the message to judge the outcome.
                    message = response.FormattedError;
                    return response.IsSuccess;
                }

                // A null result means the response could not be read as a JSON container, which is
                // reported as an unsupported response type.
                message = Constants.ErrorMessages.WooXWsResponseTypeNotSupported;
                return false;
            }
        }

        /// <summary>
        /// Gets the last assets history.
        /// </summary>
        /// <param name="symbol">The token symbol. Not sent if empty.</param>
        /// <param name="assetType">The type of the history. Credit/collateral or economic event.</param>
        /// <param name="tokenSide">The history token side. Debit or credit.</param>
        /// <param name="assetStatus">The history status. Failed or completed.</param>
        /// <param name="startTime">The nullable start time in UTC.</param>
        /// <param name="endTime">The nullable end time in UTC.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <param name="message">The output message to be updated if there is an error.</param>
        /// <returns>The last assets history.</returns>
        internal WooXAssetHistory[] GetAssetHistory(string symbol, WooXAssetHistoryType? assetType, WooXAssetHistoryTokenSide? tokenSide,
            WooXAssetHistoryStatus? assetStatus, DateTime? startTime, DateTime? endTime, CancellationToken token, out string message)
        {
            // The callback may run once per page, so the message ends up holding the error of the
            // last page fetched; when no page runs it stays null, despite the null-forgiving
            // operator.
            string? error = null;
            var result = QueryCursor(limit =>
            {
                using (WooXSignature param = new(_accountInfo.RestAPI + Constants.WooX.Api.AssetHistory, _accountInfo.SecretKey, IWooXRequestParam.RequestVersion.APIv1))
                {
                    // The page size comes from QueryCursor on each call, so it can differ between
                    // pages.
                    param.Add(Constants.WooX.Api.WooXRequestParams.maxCount, limit);

                    // Filter values are added without the flag the numeric values use; empty
                    // symbols and missing filters are left out so the server applies no filter for
                    // them.
                    if (!string.IsNullOrEmpty(symbol))
                        param.Add(Constants.WooX.Api.WooXRequestParams.orderSymbol, symbol, false);

                    if (assetType.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.type, assetType.Value.GetEnumMember(), false);

                    if (tokenSide.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.tokenSide, tokenSide.Value.GetEnumMember(), false);

                    if (assetStatus.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.status, assetStatus.Value.GetEnumMember(), false);

                    if (startTime.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.startT, new DateTimeOffset(startTime.Value).ToUnixTimeMilliseconds());

                    if (endTime.HasValue)
                        param.Add(Constants.WooX.Api.WooXRequestParams.endT, new DateTimeOffset(endTime.Value).ToUnixTimeMilliseconds());

                    var req = Get<WooXResponsePageData<WooXAssetHistory[]>>(param, Waiter.GetAssetHistoryWaiter, token);
                    error = req.FormattedError;
                    return req;
                }
            }, token);

            message = error!;
            return result;
        }

        /// <summary>
        /// Subscribes to the private streams.
        /// </summary>
        /// <param name="token">The token for cancel operation.</param>
        internal void Subscribe(CancellationToken token)
        {
            // All four private topics use the API key as their topic, so one subscription covers
            // balance, orders, executions and positions for this account only.
            _connectionManager.Subscribe(_wsConnector,
            [
                new StreamConnectionManager.Models.StreamMetadata
                {
                    Name = Constants.WooX.Api.Ws.Main.Topic.Balance,
                    Topic = _accountInfo.ApiKey
                },
                new StreamConnectionManager.Models.StreamMetadata
                {
                    Name = Constants.WooX.Api.Ws.Main.Topic.OrderUpdate,
                    Topic = _accountInfo.ApiKey
                },
                new StreamConnectionManager.Models.StreamMetadata
                {
                    Name = Constants.WooX.Api.Ws.Main.Topic.ExecutionReport,
                    Topic = _accountInfo.ApiKey
                },
                new StreamConnectionManager.Models.StreamMetadata
                {
                    Name = Constants.WooX.Api.Ws.Main.Topic.PositionUpdate,
                    Topic = _accountInfo.ApiKey
                }
            ], null);
        }

        /// <summary>
        /// Handles the data received from a stream.
        /// </summary>
        /// <param name="metadata">The stream metadata.</param>
        /// <param name="data">The stream data.</param>
        private void OnDataReceived(StreamConnectionManager.Models.StreamMetadata metadata, object data)
        {
            try
            {
                switch (data)
                {
                    // Objects arrive already typed by the adapter; a type not listed here is
                    // dropped without a log.
                    case WooXBalance balance:
                        BalanceUpdate?.Invoke(balance);
                        break;

                    case WooXPositionsUpdate positionsUpdate:
                        // Returning when nobody listens skips the symbol copying below, which only
                        // matters for listeners.
                        if (PositionUpdate is null)
                            return;

                        foreach (var pair in positionsUpdate.Positions)
                        {
                            // The symbol comes only from the dictionary key, so each position
                            // object is changed in place before it is handed on.
                            pair.Value.Symbol = pair.Key;
                            PositionUpdate.Invoke(pair.Value);
                        }
                        break;

                    case WooXOrderUpdate orderUpdate:
                        OrderUpdate?.Invoke(orderUpdate);
                        break;

                    // Algo order updates arrive as an array and are raised one item at a time, in
                    // array order.
                    case WooXOrderAlgoResult[] algoOrders:
                        if (AlgoOrderUpdate is null)
                            return;

                        foreach (var algoOrder in algoOrders)
                            AlgoOrderUpdate.Invoke(algoOrder);
                        break;

                    case WooXExecutionReport executionReport:
                        ExecutionReportUpdate?.Invoke(executionReport);
                        break;
                }
            }
            catch (Exception exception)
            {
                // An exception thrown by any listener is logged here and not rethrown, so one
                // faulty handler cannot stop the stream; the rest of a batch is then skipped.
                Core.Instance.Loggers.Log(exception, Constants.Language.ExceptionInEventHandler, connectionId: _accountInfo.ConnectionName);
            }
        }

        /// <summary>
        /// Sends a request over the stream connection.
        /// </summary>
        /// <param name="request">The request.</param>
        /// <param name="token">The token for cancel operation.</param>
        /// <returns>The response, or null if the response type is not supported.</returns>
        private WooXWsResponse<T>? SendWsRequest<T>(WooXWsRequest request, CancellationToken token) where T : class
        {
            // Requests are keyed by API key alone; a reply that is not a JSON object or array
            // gives null, which the callers treat as an unsupported type.
            if (_connectionManager.SendRequest(new StreamConnectionManager.Models.StreamConnectionKey(_accountInfo.ApiKey, null), request, token) is not JContainer response)
                return null;

            return response.ToObject<WooXWsResponse<T>>();
        }

        /// <summary>
        /// Handles a create adapter event.
        /// </summary>
        /// <param name="connectionName">Name of a connection.</param>
        /// <returns>An adapter.</returns>
        private StreamConnectionManager.Abstractions.IStreamConnectionAdapter OnCreateAdapter(string connectionName)
        {
            // A new adapter is made for each connection the manager opens, each sharing this
            // client's serializer settings and API key.
            return new WooXStreamConnectionAdapter(JsonSerializerSettings, this, _accountInfo.ApiKey);
        }
    }
}
