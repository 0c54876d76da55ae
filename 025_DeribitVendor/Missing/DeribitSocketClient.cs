// The base socket client of the signed client DeribitApiClient: the part's DeribitWebSocketApi under the names DeribitApiClient overrides and
// calls, plus the market-data members DeribitMarketDataVendor calls on it (handlers, order book, last, chart data) and
// the private channels and replies of the trading vendor (DeribitTradingVendor).
using DeribitVendor;
using Newtonsoft.Json.Linq;
using TradingPlatform.VendorAPI.Deribit;

namespace 냎
{
    internal class DeribitSocketClient : DeribitWebSocketApi
    {
        private Action<DeribitOrderBook> orderBook;
        private Action<DeribitErrorResponse> errors;
        private Action<DeribitUserChanges> userChanges;
        private Action<DeribitPortfolio> portfolio;

        public DeribitSocketClient(string address) : base(address)
        {
            this.Heartbeat += response =>
            {
                if (response.Error != null)
                    this.errors?.Invoke(response);
            };
        }

        /// <summary>The socket, under the name the signed client sends through.</summary>
        protected DeribitWebSocket 냟냕 => this.socket;

        internal override bool Connect(CancellationToken token, out DeribitError error) => this.낿(token, out error);

        internal virtual bool 낿(CancellationToken token, out DeribitError error) => base.Connect(token, out error);

        internal override void Disconnect() => this.낿();

        internal virtual void 낿() => base.Disconnect();

        protected override void ProcessChannelData(string resultType, JToken data) => this.낿(resultType, data);

        protected virtual void 낿(string channel, JToken token)
        {
            // The private channels of the trading vendor (constants.cs names them).
            if (channel.StartsWith(Channels.UserChanges + "."))
            {
                this.userChanges?.Invoke(token.ToObject<DeribitUserChanges>());
                return;
            }

            if (channel.StartsWith(Channels.UserPortfolio + "."))
            {
                this.portfolio?.Invoke(token.ToObject<DeribitPortfolio>());
                return;
            }

            if (channel.StartsWith(Channels.Book + "."))
            {
                this.orderBook?.Invoke(token.ToObject<DeribitOrderBook>());
                return;
            }

            base.ProcessChannelData(channel, token);
        }

        protected override void ParseResponse(DeribitResponseWaiter<DeribitResponse> response, JContainer result) => this.낿(response, result);

        protected virtual void 낿(DeribitPendingRequest<DeribitResponse> message, JContainer data)
        {
            if (message.Method == PublicDataSubKeys.endpoint_get_tradingview_chart_data)
            {
                message.Response = data.ToObject<JsonRpcResult<DeribitChartResult>>();
                return;
            }

            // The replies of the requests the trading vendor makes beyond the signed client's own (DeribitApiClient.Trading.cs).
            switch (message.Method)
            {
                case JRpcMethods.api_private_user_trades_by_instrument_and_time:
                    message.Response = data.ToObject<JsonRpcResult<DeribitTradesResult>>();
                    return;
                case 냎.DeribitApiClient.TransactionLogMethod:
                    message.Response = data.ToObject<JsonRpcResult<DeribitTransactionLogPage>>();
                    return;
                case PublicDataSubKeys.endpoint_get_book_summary_by_instrument:
                    message.Response = data.ToObject<JsonRpcResult<IList<DeribitTicker>>>();
                    return;
            }

            if (message is DeribitResponseWaiter<DeribitResponse> waiter)
                base.ParseResponse(waiter, data);
        }

        protected override void OnRequestSent(DeribitRequest request) => this.낿(request);

        protected virtual void 낿(DeribitRequest request) => base.OnRequestSent(request);

        protected JsonRpcResult<T> 낿<T>(DeribitRequest request, CancellationToken token, out DeribitError error) where T : class =>
            this.SendRequest<T>(request, token, out error);

        protected DeribitResponse 낿(DeribitRequest request, CancellationToken token, out DeribitError error) =>
            this.SendRequest(request, token, out error);

        internal DeribitChartResult GetChartData(string symbol, string resolution, long start, long end, CancellationToken token, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = PublicDataSubKeys.endpoint_get_tradingview_chart_data,
                Params = new Dictionary<string, object>
                {
                    [a.j.냪()] = symbol,
                    [a.j.냟()] = start,
                    [a.j.넑()] = end,
                    [a.j.낲()] = resolution
                }
            };

            return this.SendRequest<DeribitChartResult>(request, token, out error)?.Result;
        }

        internal void SubscribeOrderBook(string symbol, CancellationToken token) => this.SendBookSubscription(a.j.낢(), symbol);

        internal void UnsubscribeOrderBook(string symbol, CancellationToken token) => this.SendBookSubscription(a.j.낶(), symbol);

        private void SendBookSubscription(string method, string symbol)
        {
            this.socket.Send(new DeribitRequest
            {
                Method = method,
                Params = new Dictionary<string, object>
                {
                    [a.j.냜()] = new List<object> { JRpcMethods.api_private_method_ticker_dtm.Replace("{instrument_name}", symbol) }
                }
            });
        }

        internal void SubscribeLast(string symbol, CancellationToken token) => this.SubscribeTrades(symbol, token);

        internal void UnsubscribeLast(string symbol, CancellationToken token) => this.UnsubscribeTrades(symbol, token);

        /// <summary>A synthetic underlier's last price comes from the ticker of one of its strikes.</summary>
        internal void SubscribeLast(string symbol, string strike, CancellationToken token) => this.SubscribeTicker(symbol, strike, token);

        internal void UnsubscribeLast(string symbol, string strike, CancellationToken token) => this.UnsubscribeTicker(symbol, strike, token);

        internal void AddHandler(Action<DeribitTrade> handler) => this.Trades += handler;

        internal void RemoveHandler(Action<DeribitTrade> handler) => this.Trades -= handler;

        internal void AddHandler(Action<DeribitQuote> handler) => this.Quotes += handler;

        internal void RemoveHandler(Action<DeribitQuote> handler) => this.Quotes -= handler;

        internal void AddHandler(Action<DeribitOrderBook> handler) => this.orderBook += handler;

        internal void RemoveHandler(Action<DeribitOrderBook> handler) => this.orderBook -= handler;

        internal void AddHandler(DeribitTickerCalcIvHandler handler) => this.InstTickerCalcIv += handler;

        internal void RemoveHandler(DeribitTickerCalcIvHandler handler) => this.InstTickerCalcIv -= handler;

        internal void AddHandler(DeribitIndexPriceChangedHandler handler) => this.IndexPriceChanged += handler;

        internal void RemoveHandler(DeribitIndexPriceChangedHandler handler) => this.IndexPriceChanged -= handler;

        internal void Subscribe(Action<DeribitUserChanges> handler) => this.userChanges += handler;

        internal void Unsubscribe(Action<DeribitUserChanges> handler) => this.userChanges -= handler;

        internal void Subscribe(Action<DeribitPortfolio> handler) => this.portfolio += handler;

        internal void Unsubscribe(Action<DeribitPortfolio> handler) => this.portfolio -= handler;

        internal void AddHandler(Action<DeribitErrorResponse> handler) => this.errors += handler;

        internal void RemoveHandler(Action<DeribitErrorResponse> handler) => this.errors -= handler;
    }

    internal partial class DeribitApiClient
    {
        /// <summary>The vendor's name for the trades request of the signed client.</summary>
        internal DeribitTradesResult GetTradesHistory(string symbol, long start, long end, int count, bool includeOld, DeribitSorting sorting, CancellationToken token, out DeribitError error) =>
            this.낿(token, symbol, start, end, count, includeOld, sorting, out error);
    }
}
