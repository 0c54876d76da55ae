/*
 * Abstract base for derivative-market clients that adds a third stream connection, for index and
 * mark-price klines, next to the market-data and trading connections that the base stream class
 * manages. Connect registers that extra listener and connection manager before running the base
 * connect, and Disconnect detaches and disposes them before the base disconnect. Kline history
 * calls are routed by symbol type and history type, and index or mark-price kline requests go over
 * the extra connection. Authentication signs a parameter set and sends it over the trading stream.
 * Incoming stream messages are turned into typed events, and most account and order operations are
 * virtual defaults that return empty results for derived clients to override.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.Common;
using HuobiGlobalFullVendor.Constants;
using HuobiGlobalVendor.SignGeneration;
using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace HuobiGlobalFullVendor.Derivatives
{
    /// <summary>
    /// The generic parameters fix the concrete symbol, position, account, order and trigger-order
    /// types, so the events and the private-message pattern matching work on the types each derived
    /// client uses.
    /// </summary>
    internal abstract class HuobiGlobalDerivativeApiBase<TSymbol, TPosition, TAccount, TOrder, TTriggerOrder> : HuobiGlobalStreamApiBase<TSymbol> where TSymbol : HuobiGlobalSymbol where TPosition : DerivativePosition where TAccount : DerivativeAccount where TOrder : DerivativeOrder where TTriggerOrder : DerivativeTriggerOrder
    {
        /// <summary>
        /// Kept for the endpoints and API key read later by Connect, Authenticate and
        /// UpdatePrivateSubscriptions.
        /// </summary>
        protected HuobiGlobalConnectionSettings Settings;
        protected DerivativeApiContext ApiContext;
        private ResponseWaiter<DerivativeAuthResponse> responseWaiter;
        /// <summary>
        /// Created by Connect and handed, with the connection manager, to the base
        /// UpdateSubscription overload, so index and mark-price subscriptions land on this
        /// listener.
        /// </summary>
        private DerivativeStreamListener indexKlineListener;
        /// <summary>
        /// Null until Connect runs, and both SendIndexKlineRequest and UpdateSubscription pass it
        /// on, so those calls need a prior Connect.
        /// </summary>
        private IStreamConnectionManager indexKlineConnectionManager;

        /// <summary>
        /// Raised from OnIndexKlineListenerMessage, as is MarkPriceKlineReceived; the order-book
        /// events come from OnSymbolMessage and the remaining events from OnPrivateMessage.
        /// </summary>
        internal event IndexKlineHandler<TSymbol> IndexKlineReceived;
        internal event MarkPriceKlineHandler<TSymbol> MarkPriceKlineReceived;
        internal event OrderBookHandler<TSymbol> OrderBookSnapshotReceived;
        internal event OrderBookHandler<TSymbol> OrderBookUpdateReceived;
        internal event Action<TOrder> OrderReceived;
        internal event Action<TAccount> AccountReceived;
        internal event Action<TPosition> PositionReceived;
        /// <summary>
        /// Raised once for each trigger order in a received array, and only for orders whose
        /// EventType has a value.
        /// </summary>
        internal event Action<HoubiGlobalDirevativeTriggerEventType, TTriggerOrder> TriggerOrderReceived;
        internal event Action<string> NotificationReceived;

        public HuobiGlobalDerivativeApiBase(HuobiGlobalConnectionSettings settings) : base(settings)
        {
            Settings = settings;

            this.ApiContext = new DerivativeApiContext();
        }

        /// <summary>
        /// Sets up the index-kline listener and its connection manager before calling the base
        /// Connect, so the extra connection exists once the base connection work starts; the
        /// returned value and error come only from the base call.
        /// </summary>
        internal override bool Connect(CancellationToken token, out string error)
        {
            // The listener name is the connection name plus a fixed suffix, which keeps it apart
            // from this connection's other listeners.
            indexKlineListener = new DerivativeStreamListener(ConnectionName + Literals.IndexKlineListenerSuffix());
            indexKlineListener.MessageReceived += OnIndexKlineListenerMessage;

            // The factory builds the manager from this config and uses CreateIndexKlineAdapter to
            // make the adapter for the endpoint.
            indexKlineConnectionManager = StreamConnectionManagerFactory.RegisterListener(indexKlineListener, new StreamConnectionManagerConfig
            {
                Endpoint = Settings.IndexKlineDataWss.AbsoluteUri,
                Limits = new StreamConnectionManagerLimits(40, 50, 1),
                PingPeriod = TimeSpan.FromSeconds(5),
                IsReconnectionAllowedPredicate = _ => true,
                StreamAdapterFactory = CreateIndexKlineAdapter
            });

            // The same disconnect, error and log handlers are attached here; Disconnect removes
            // them before disposing the manager.
            indexKlineConnectionManager.StreamConnectionDisconnected += OnStreamConnectionDisconnected;
            indexKlineConnectionManager.Error += OnStreamConnectionError;
            indexKlineConnectionManager.Log += OnStreamConnectionLog;

            return base.Connect(token, out error);
        }

        /// <summary>
        /// Each step is guarded by a null check, so Disconnect can run even when Connect never did;
        /// handlers are detached before Dispose so no further manager events reach this instance.
        /// </summary>
        internal override void Disconnect()
        {
            if (indexKlineListener != null)
            {
                indexKlineListener.MessageReceived -= OnIndexKlineListenerMessage;
                StreamConnectionManagerFactory.UnregisterListener(indexKlineListener);
            }

            if (indexKlineConnectionManager != null)
            {
                indexKlineConnectionManager.StreamConnectionDisconnected -= OnStreamConnectionDisconnected;
                indexKlineConnectionManager.Error -= OnStreamConnectionError;
                indexKlineConnectionManager.Log -= OnStreamConnectionLog;

                indexKlineConnectionManager.Dispose();
            }

            base.Disconnect();
        }

        #region Klines

        /// <summary>
        /// Picks a loader from the symbol type and history type and returns an empty array for
        /// unsupported pairs. For example, an Index symbol with Mark history calls no loader and
        /// returns an empty array with a null error.
        /// </summary>
        internal override HuobiGlobalKline[] LoadHistory(TSymbol symbol, HuobiGlobalPeriod period, HistoryType historyType, DateTime from, DateTime to, CancellationToken token, out string error)
        {
            // Starts as null so that unsupported combinations report no error; only the chosen
            // loader sets it.
            error = null;

            var klines = Array.Empty<HuobiGlobalKline>();

            switch (symbol.SymbolType)
            {
                case DerivativeSymbolType.CoinMarginedFutures:
                case DerivativeSymbolType.CoinMarginedSwap:
                case DerivativeSymbolType.UsdtMarginedSwap:
                    switch (historyType)
                    {
                        case HistoryType.Last:
                            klines = this.LoadKlines(symbol, period, from, to, token, out error);
                            break;
                        case HistoryType.Mark:
                            klines = this.LoadMarkPriceKlines(symbol, period, from, to, token, out error);
                            break;
                    }
                    break;
                // Index symbols support only Last history, which is served by the index-kline
                // channel.
                case DerivativeSymbolType.Index:
                    if (historyType == HistoryType.Last)
                    {
                        klines = this.LoadIndexKlines(symbol, period, from, to, token, out error);
                    }
                    break;
            }

            return klines;
        }

        /// <summary>
        /// Builds the channel from the index-kline prefix and the period's enum member, forms the
        /// request topic as market prefix, symbol id, separator and channel, and converts the time
        /// range to Unix seconds before sending over the index-kline connection.
        /// </summary>
        internal virtual HuobiGlobalKline[] LoadIndexKlines(TSymbol symbol, HuobiGlobalPeriod period, DateTime from, DateTime to, CancellationToken token, out string error)
        {
            var channel = Literals.IndexKlinePrefix() + period.GetEnumMember();
            var response = this.SendIndexKlineRequest<HuobiGlobalKline[]>(new HuobiGlobalKlineRequest
            {
                Request = Literals.MarketPrefix() + symbol.HuobiSymbolId + Literals.ChannelSeparator() + channel,
                From = from.ToUnixSeconds(),
                To = to.ToUnixSeconds(),
            }, token, new StreamConnectionKey(channel));
            error = response.ErrorMessage;
            // Missing data becomes an empty array, while the error message from the response is
            // still passed back.
            return (response.Data ?? Array.Empty<HuobiGlobalKline>());
        }


        /// <summary>
        /// Same as LoadIndexKlines apart from the mark-price channel prefix; both travel over the
        /// index-kline connection.
        /// </summary>
        internal virtual HuobiGlobalKline[] LoadMarkPriceKlines(TSymbol symbol, HuobiGlobalPeriod period, DateTime from, DateTime to, CancellationToken token, out string error)
        {
            var channel = Literals.MarkPriceKlinePrefix() + period.GetEnumMember();
            var response = this.SendIndexKlineRequest<HuobiGlobalKline[]>(new HuobiGlobalKlineRequest
            {
                Request = Literals.MarketPrefix() + symbol.HuobiSymbolId + Literals.ChannelSeparator() + channel,
                From = from.ToUnixSeconds(),
                To = to.ToUnixSeconds(),
            }, token, new StreamConnectionKey(channel));
            error = response.ErrorMessage;
            return (response.Data ?? Array.Empty<HuobiGlobalKline>());
        }

        #endregion

        /// <summary>
        /// Builds the signature parameters (access key, method, version, timestamp), signs them
        /// with the secret key against the trading endpoint's host and path, and sends the auth
        /// request over the trading stream keyed by the API key. A null or differently typed reply
        /// becomes a failure that names the connection.
        /// </summary>
        protected override bool Authenticate(string apiKey, string secretKey, CancellationToken token, out string error)
        {
            var signatureVersion = Literals.SignatureVersionValue();
            var signatureMethod = Literals.SignatureMethodValue();
            // One timestamp string goes into both the signed parameters and the request body, so
            // both carry the same value.
            var timestamp = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow.ToString(Literals.TimestampFormat());
            var parameters = new HuobiGlobalParametersCollection()
                .AddParam(Literals.AccessKeyParamName(), apiKey)
                .AddParam(Literals.SignatureMethodParamName(), signatureMethod)
                .AddParam(Literals.SignatureVersionParamName(), signatureVersion)
                .AddParam(Literals.TimestampParamName(), timestamp);

            // The "as" cast yields null when no reply arrives or the reply is not a
            // DerivativeAuthResponse, and both cases take the no-response branch below.
            var response = TradingStreamManager.SendRequest(new StreamConnectionKey(apiKey), new HuobiGlobalAuthRequest
            {
                Type = Literals.AuthTypeValue(),
                AccessKey = apiKey,
                Op = Literals.AuthOperation(),
                Signature = DerivativeSignature.Sign(secretKey, Literals.SignatureHttpMethod(), Settings.TradingWss.Host, Settings.TradingWss.PathAndQuery, parameters.BuildParams()),
                SignatureMethod = signatureMethod,
                SignatureVersion = signatureVersion,
                Timestamp = timestamp
            }, token) as DerivativeAuthResponse;

            if (response == null)
            {
                error = Literals.NoAuthResponsePrefix() + Settings.ConnectionName + Literals.NoAuthResponseSuffix();
                return false;
            }

            error = response.ErrorMessage;

            // The result follows the response's own success flag, and the error text is the
            // response's message even on success.
            return response.IsSuccess;
        }

        /// <summary>
        /// Base default: returns a new empty result with an empty error string; derived clients
        /// override this to reach the exchange.
        /// </summary>
        internal virtual DerivativeLeverageResult SetLeverage(TSymbol symbol, int leverage, CancellationToken token, out string error)
        {
            error = string.Empty;

            return new DerivativeLeverageResult();
        }

        /// <summary>
        /// Base default returning no positions and an empty error string; LoadAccounts, LoadAssets
        /// and LoadAccountInfos follow the same pattern.
        /// </summary>
        internal virtual TPosition[] LoadPositions(CancellationToken token, out string error)
        {
            error = string.Empty;

            return Array.Empty<TPosition>();
        }

        internal virtual TAccount[] LoadAccounts(CancellationToken token, out string error)
        {
            error = string.Empty;

            return Array.Empty<TAccount>();
        }

        /// <summary>
        /// The async defaults return already-completed tasks that wrap new empty results, so
        /// callers can await them without any I/O.
        /// </summary>
        internal virtual Task<DerivativeResult<TOrder[]>> GetOpenOrdersAsync(TSymbol symbol, CancellationToken token)
        {
            return Task.FromResult(new DerivativeResult<TOrder[]>());
        }

        internal virtual Task<DerivativeResult<TTriggerOrder[]>> GetOpenTriggerOrdersAsync(TSymbol symbol, CancellationToken token)
        {
            return Task.FromResult(new DerivativeResult<TTriggerOrder[]>());
        }

        internal virtual Task<DerivativeResult<HuobiGlobalTradeTransaction[]>> GetTradeTransactionsAsync(TSymbol symbol, HoubiGlobalDirevativeTradeTransactionType transactionType, int days, CancellationToken token)
        {
            return Task.FromResult(new DerivativeResult<HuobiGlobalTradeTransaction[]>());
        }

        internal virtual Task<DerivativeResult<TOrder[]>> GetOrderHistoryAsync(TSymbol symbol, int days, CancellationToken token)
        {
            return Task.FromResult(new DerivativeResult<TOrder[]>());
        }

        internal virtual Task<DerivativeResult<TTriggerOrder[]>> GetTriggerOrderHistoryAsync(TSymbol symbol, int days, CancellationToken token)
        {
            return Task.FromResult(new DerivativeResult<TTriggerOrder[]>());
        }

        internal virtual DerivativeAssetInfo[] LoadAssets(CancellationToken token, out string error)
        {
            error = string.Empty;

            return Array.Empty<DerivativeAssetInfo>();
        }

        #region Private

        internal virtual DerivativeAccountInfo[] LoadAccountInfos(CancellationToken token, out string error)
        {
            error = string.Empty;

            return Array.Empty<DerivativeAccountInfo>();
        }

        /// <summary>
        /// Gathers items page by page, starting at page 1. It asks next for the server-reported
        /// CurrentPage plus one and stops when TotalPage equals CurrentPage, or on cancellation, a
        /// null page or an empty page. Example: with TotalPage 3 it loads pages 1, 2 and 3, then
        /// stops. Items already gathered are returned on every exit.
        /// </summary>
        protected TModel[] LoadAllPages<TModel>(Func<short, DerivativePage<TModel>> pageLoader, CancellationToken token)
        {
            short pageNumber = 1;
            bool hasMore = true;
            var list = new List<TModel>();

            while (hasMore)
            {
                if (token.IsCancellationRequested)
                    break;

                // A null loader gives a null page, which takes the break below and yields an empty
                // array.
                var page = pageLoader?.Invoke(pageNumber);

                if (page?.Items == null || page.Items.Length == 0)
                    break;

                list.AddRange(page.Items);

                // The next page number comes from the page's own CurrentPage rather than a local
                // counter, cast back to short.
                pageNumber = (short)(page.CurrentPage + 1);
                hasMore = (page.TotalPage != page.CurrentPage);
            }

            return list.ToArray();
        }

        /// <summary>
        /// Same paging as the first overload, but for REST responses. It also stops at the first
        /// response with a formatted error and reports that error along with the last response
        /// seen, while still returning items from the pages loaded before it.
        /// </summary>
        protected TModel[] LoadAllPages<TModel, TPage>(Func<short, HuobiGlobalRestResponse<TPage>> pageLoader, CancellationToken token, out string error, out HuobiGlobalRestResponseBase lastResponse)
            where TPage : DerivativePage<TModel>
        {
            short pageNumber = 1;
            error = null;
            bool hasMore = true;
            lastResponse = null;
            var list = new List<TModel>();

            while (hasMore)
            {
                if (token.IsCancellationRequested)
                    break;

                var response = pageLoader?.Invoke(pageNumber);

                lastResponse = response;
                // Overwritten on every page, so after a full successful run the error holds the
                // last page's formatted error message.
                error = response.FormattedErrorMessage;

                if (!string.IsNullOrEmpty(response.FormattedErrorMessage))
                    break;

                if (response?.Data?.Items == null || response.Data.Items.Length == 0)
                    break;

                list.AddRange(response.Data.Items);

                pageNumber = (short)(response.Data.CurrentPage + 1);
                hasMore = (response.Data.TotalPage != response.Data.CurrentPage);
            }

            return list.ToArray();
        }

        /// <summary>
        /// Base defaults for order placement and cancellation return new empty results with an
        /// empty error string; derived clients override them.
        /// </summary>
        internal virtual DerivativeOrderResponse PlaceOrder(DerivativeOrderRequest request, CancellationToken token, out string error)
        {
            error = string.Empty;
            return new DerivativeOrderResponse();
        }

        internal virtual DerivativeCancelResult CancelOrder(TOrder order, CancellationToken token, out string error)
        {
            error = string.Empty;
            return new DerivativeCancelResult();
        }

        internal virtual DerivativeCancelResult CancelTriggerOrder(TTriggerOrder order, CancellationToken token, out string error)
        {
            error = string.Empty;
            return new DerivativeCancelResult();
        }

        internal virtual DerivativeOrderResponse PlaceTriggerOrder(DerivativeOrderRequest request, CancellationToken token, out string error)
        {
            error = string.Empty;
            return new DerivativeOrderResponse();
        }

        internal virtual DerivativeOrderResponse PlaceTpSlOrder(DerivativeOrderRequest request, CancellationToken token, out string error)
        {
            error = string.Empty;
            return new DerivativeOrderResponse();
        }

        #region Subscription

        /// <summary>
        /// The index and mark-price wrappers pass trackSubscription as false, unlike the default of
        /// true on UpdateSubscription.
        /// </summary>
        internal void SubscribeIndexKline(TSymbol symbol)
        {
            this.UpdateSubscription(symbol, DerivativeStreamType.IndexKline, false, false);
        }

        internal void UnsubscribeIndexKline(TSymbol symbol)
        {
            this.UpdateSubscription(symbol, DerivativeStreamType.IndexKline, true, false);
        }

        internal void SubscribeMarkPriceKline(TSymbol symbol)
        {
            this.UpdateSubscription(symbol, DerivativeStreamType.MarkPriceKline, false, false);
        }

        internal void UnsubscribeMarkPriceKline(TSymbol symbol)
        {
            this.UpdateSubscription(symbol, DerivativeStreamType.MarkPriceKline, true, false);
        }

        /// <summary>
        /// Sends subscription changes for the given stream type to the index-kline connection
        /// manager and listener through the base overload.
        /// </summary>
        protected void UpdateSubscription(TSymbol symbol, DerivativeStreamType streamType, bool unsubscribe = false, bool trackSubscription = true)
        {
            this.UpdateSubscription(symbol, streamType, indexKlineConnectionManager, indexKlineListener, unsubscribe, trackSubscription);
        }

        /// <summary>
        /// Builds stream names from the market prefix, symbol id and a stream-specific suffix for
        /// depth, index-kline and mark-price streams; only depth carries arguments, and every other
        /// stream type is handled by the base class.
        /// </summary>
        protected override bool TryGetStreamMetadata(TSymbol symbol, DerivativeStreamType streamType, out StreamMetadata metadata)
        {
            switch (streamType)
            {
                case DerivativeStreamType.Depth:
                    metadata = new StreamMetadata
                    {
                        Name = Literals.MarketPrefix() + symbol.HuobiSymbolId + Literals.DepthStreamSuffix(),
                        Topic = Literals.DepthTopic(),
                        Arguments = Literals.DepthArguments(),
                    };
                    break;
                case DerivativeStreamType.IndexKline:
                    metadata = new StreamMetadata
                    {
                        Name = Literals.MarketPrefix() + symbol.HuobiSymbolId + Literals.IndexKlineStreamSuffix(),
                        Topic = Literals.IndexKlineTopic(),
                    };
                    break;
                case DerivativeStreamType.MarkPriceKline:
                    metadata = new StreamMetadata
                    {
                        Name = Literals.MarketPrefix() + symbol.HuobiSymbolId + Literals.MarkPriceKlineStreamSuffix(),
                        Topic = Literals.MarkPriceKlineTopic(),
                    };
                    break;
                default:
                    return base.TryGetStreamMetadata(symbol, streamType, out metadata);
            }

            // True whenever metadata was set here, which each of the three cases above does.
            return metadata != null;
        }

        internal override void SubscribePrivateStreams(CancellationToken cancellationToken)
        {
            this.UpdatePrivateSubscriptions(cancellationToken, false);
        }

        internal override void UnsubscribePrivateStreams(CancellationToken cancellationToken)
        {
            this.UpdatePrivateSubscriptions(cancellationToken, true);
        }

        /// <summary>
        /// Builds the orders, accounts, positions and trigger-orders streams, each with the API key
        /// as topic, and subscribes or unsubscribes all four together on the trading stream.
        /// </summary>
        protected virtual void UpdatePrivateSubscriptions(CancellationToken cancellationToken, bool unsubscribe = false)
        {
            var streams = new[]
            {
                new StreamMetadata
                {
                    Name = Literals.OrdersStreamName(),
                    Topic = Settings.ApiKey
                },
                new StreamMetadata
                {
                    Name = Literals.AccountsStreamName(),
                    Topic = Settings.ApiKey
                },
                new StreamMetadata
                {
                    Name = Literals.PositionsStreamName(),
                    Topic = Settings.ApiKey
                },
                new StreamMetadata
                {
                    Name = Literals.TriggerOrdersStreamName(),
                    Topic = Settings.ApiKey
                }
            };

            if (unsubscribe)
                TradingStreamManager.Unsubscribe(TradingStreamListener, streams);
            else
                TradingStreamManager.Subscribe(TradingStreamListener, streams);
        }

        /// <summary>
        /// Drops messages whose stream name has no entry in Subscriptions, then raises the
        /// mark-price or index kline event based on the metadata topic; non-kline messages and
        /// other topics are ignored.
        /// </summary>
        private void OnIndexKlineListenerMessage(StreamMetadata metadata, object message)
        {
            if (!Subscriptions.TryGetValue(metadata.Name, out var subscription))
            {
                return;
            }
            if (message is HuobiGlobalKline kline)
            {
                if (metadata.Topic == Literals.MarkPriceKlineTopic())
                {
                    this.MarkPriceKlineReceived?.Invoke(subscription.Symbol, kline);
                }
                else if (metadata.Topic == Literals.IndexKlineTopic())
                {
                    this.IndexKlineReceived?.Invoke(subscription.Symbol, kline);
                }
            }
        }

        /// <summary>
        /// Order books are split into snapshot and incremental update events by IsSnapshot; any
        /// other message goes to the base handler.
        /// </summary>
        protected override void OnSymbolMessage(DerivativeSubscription<TSymbol> subscription, StreamMetadata metadata, object message)
        {
            if (message is HuobiGlobalOrderBook orderBook)
            {
                if (orderBook.IsSnapshot)
                {
                    this.OrderBookSnapshotReceived?.Invoke(subscription.Symbol, orderBook);
                }
                else
                {
                    this.OrderBookUpdateReceived?.Invoke(subscription.Symbol, orderBook);
                }
                return;
            }
            base.OnSymbolMessage(subscription, metadata, message);
        }

        /// <summary>
        /// A single order raises OrderReceived, while trigger-order, position and account arrays
        /// raise one event per element; messages of any other type are ignored.
        /// </summary>
        protected override void OnPrivateMessage(StreamMetadata metadata, object message)
        {
            switch (message)
            {
                case TOrder order:
                    this.OrderReceived?.Invoke(order);
                    break;
                case TTriggerOrder[] triggerOrders:
                    {
                        for (int i = 0; i < triggerOrders.Length; i++)
                        {
                            TTriggerOrder triggerOrder = triggerOrders[i];
                            if (triggerOrder.EventType.HasValue)
                            {
                                this.TriggerOrderReceived?.Invoke(triggerOrder.EventType.Value, triggerOrder);
                            }
                        }

                        break;
                    }
                case TPosition[] positions:
                    {
                        for (int i = 0; i < positions.Length; i++)
                        {
                            TPosition position = positions[i];
                            this.PositionReceived?.Invoke(position);
                        }

                        break;
                    }
                case TAccount[] accounts:
                    {
                        for (int i = 0; i < accounts.Length; i++)
                        {
                            TAccount account = accounts[i];
                            this.AccountReceived?.Invoke(account);
                        }

                        break;
                    }
            }
        }

        #endregion

        /// <summary>
        /// Sends over the index-kline connection manager, so it needs Connect to have created that
        /// manager first.
        /// </summary>
        protected HuobiGlobalStreamResponse<TResult> SendIndexKlineRequest<TResult>(HuobiGlobalStreamRequest request, CancellationToken token, StreamConnectionKey key)
        {
            return this.SendRequest<TResult>(request, token, indexKlineConnectionManager, key);
        }

        #endregion

        #region StreamConnection

        /// <summary>
        /// The market-data adapter gets this instance.
        /// </summary>
        protected override IStreamConnectionAdapter CreateMarketDataAdapter()
        {
            return new HuobiGlobalMarketDataStreamAdapter(this);
        }

        protected override IStreamConnectionAdapter CreateTradingAdapter()
        {
            // The trading adapter is built with the same order, trigger-order, account and
            // position types that OnPrivateMessage matches on.
            return new HuobiGlobalDerivativeTradingStreamAdapter<TOrder, TTriggerOrder, TAccount, TPosition>();
        }

        /// <summary>
        /// Used as the StreamAdapterFactory in Connect; it ignores the endpoint argument and gives
        /// the adapter this instance.
        /// </summary>
        private IStreamConnectionAdapter CreateIndexKlineAdapter(string endpoint)
        {
            return new HuobiGlobalIndexKlineStreamAdapter(this);
        }

        #endregion
    }
}
