/*
 * Wraps the authenticated REST endpoints and the private push stream of the exchange API. Each
 * query builds a URL from Config.RestAPI plus path and query literals, and calls the inherited
 * Get, Delete or Post, which returns a Result. It copies Result.FormattedMessage into an out error
 * or a response field and returns Result.Data or a fallback. Paged queries pass a per-page URL
 * builder to LoadPages. On the stream side, Subscribe registers three topics and OnMessage routes
 * each incoming message to the matching event.
 */
using System;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace KuCoinVendor
{
    using KuCoinVendor.Api;

    /// <summary>
    /// Adds account-level calls on top of RestService, which supplies the credentials, the HTTP
    /// verbs, paging and the stream plumbing.
    /// </summary>
    internal class PrivateClient : RestService
    {
        /// <summary>
        /// Raised when a balance update arrives on the private stream.
        /// </summary>
        internal event BalanceHandler? BalanceUpdated;

        /// <summary>
        /// Raised when an order update arrives on the private stream.
        /// </summary>
        internal event OrderHandler? OrderUpdated;

        /// <summary>
        /// Raised when a position update arrives on the private stream.
        /// </summary>
        internal event PositionHandler? PositionUpdated;

        public PrivateClient(string apiKey, string apiSecret, string passphrase, ClientSettings settings)
            : base(apiKey, apiSecret, passphrase, settings)
        {
        }

        /// <summary>
        /// Never returns null: a failed or empty response yields a zero-length array, and error
        /// holds whatever message the Result formatted.
        /// </summary>
        internal Currency[] GetCurrencies(CancellationToken token, out string error)
        {
            Result<Currency[]> result = this.Get<Currency[]>(Config.RestAPI + Literals.CurrenciesPath(), token);

            error = result.FormattedMessage;

            return result.Data ?? new Currency[0];
        }

        internal Order[] GetActiveOrders(AccountType accountType, CancellationToken token, out string error)
        {
            string message = string.Empty;
            // The same local is written into the page-size query and handed to LoadPages, so
            // editing this one value keeps the request and the paging logic consistent.
            int pageSize = 500;

            // The callback receives a page number, rebuilds the full URL for that page and returns
            // the page payload, which is null when the request produced no data.
            Order[] orders = this.LoadPages<Order>(page =>
            {
                // The query is assembled in a fixed order: trade type from the account type's enum
                // member value, then current page, then page size.
                StringBuilder builder = new StringBuilder().Append(Config.RestAPI)
                    .Append(Literals.ActiveOrdersPath())
                    .Append(Literals.OrdersTradeTypeQuery())
                    .Append(TradingPlatform.BusinessLayer.EnumExtensions.GetEnumMember(accountType))
                    .Append(Literals.CurrentPageQuery())
                    .Append(page)
                    .Append(Literals.PageSizeQuery())
                    .Append(pageSize);

                Result<Page<Order>> response = this.Get<Page<Order>>(builder.ToString(), token);

                // Overwritten on every page call, so after LoadPages returns, this holds the
                // message from whichever page request ran last, not a merge of all of them.
                message = response.FormattedMessage;

                return response.Data;
            }, pageSize, token);

            error = message;

            return orders;
        }

        /// <summary>
        /// The client-assigned id is appended directly to the path, and the method returns null
        /// when the response carries no order.
        /// </summary>
        internal Order? GetOrderByClientOid(string clientOid, CancellationToken token, out string error)
        {
            Result<Order> result = this.Get<Order>(Config.RestAPI + Literals.ClientOrderPath() + clientOid, token);

            error = result.FormattedMessage;

            return result.Data;
        }

        /// <summary>
        /// Same shape as the client-id lookup, but keyed by the exchange-assigned order id; returns
        /// null when no order comes back.
        /// </summary>
        internal Order? GetOrder(string orderId, CancellationToken token, out string error)
        {
            Result<Order> result = this.Get<Order>(Config.RestAPI + Literals.OrderByIdPath() + orderId, token);

            error = result.FormattedMessage;

            return result.Data;
        }

        /// <summary>
        /// Uses TradeTypeQuery rather than the OrdersTradeTypeQuery used for active orders, because
        /// the two endpoints take differently named trade-type parameters.
        /// </summary>
        internal Order[] GetStopOrders(AccountType accountType, CancellationToken token, out string error)
        {
            string message = string.Empty;
            int pageSize = 500;

            Order[] orders = this.LoadPages<Order>(page =>
            {
                StringBuilder builder = new StringBuilder().Append(Config.RestAPI)
                    .Append(Literals.StopOrdersPath())
                    .Append(Literals.TradeTypeQuery())
                    .Append(TradingPlatform.BusinessLayer.EnumExtensions.GetEnumMember(accountType))
                    .Append(Literals.CurrentPageQuery())
                    .Append(page)
                    .Append(Literals.PageSizeQuery())
                    .Append(pageSize);

                Result<Page<Order>> response = this.Get<Page<Order>>(builder.ToString(), token);

                message = response.FormattedMessage;

                return response.Data;
            }, pageSize, token);

            error = message;

            return orders;
        }

        /// <summary>
        /// Always returns a new, non-null response. OrderIds stays null when the delete produced no
        /// data, so callers should check ErrorMessage or ErrorCode rather than the ids alone.
        /// </summary>
        internal override CancelOrderResponse CancelOrder(string orderId, CancellationToken token)
        {
            Result<CancelOrderResponse> result = this.Delete<CancelOrderResponse>(Config.RestAPI + Literals.OrderByIdPath() + orderId, token);

            return new CancelOrderResponse() { ErrorMessage = result.FormattedMessage, ErrorCode = result.Code, OrderIds = result.Data?.OrderIds };
        }

        /// <summary>
        /// Both bounds are sent as Unix milliseconds, so the range filtering happens on the server
        /// and every page repeats the same window.
        /// </summary>
        internal Order[] GetOrderHistory(AccountType accountType, DateTime from, DateTime to, CancellationToken token, out string error)
        {
            string message = string.Empty;
            int pageSize = 500;

            Order[] orders = this.LoadPages<Order>(page =>
            {
                // Blocks once per page before the request is built, so a long history spreads its
                // page calls over the limiter's budget; the token can cancel the wait.
                RateLimiters.OrderHistory.Wait(token);

                StringBuilder builder = new StringBuilder().Append(Config.RestAPI)
                    .Append(Literals.OrderHistoryPath())
                    .Append(Literals.OrdersTradeTypeQuery())
                    .Append(TradingPlatform.BusinessLayer.EnumExtensions.GetEnumMember(accountType))
                    .Append(Literals.StartAtQuery())
                    .Append(TradingPlatform.BusinessLayer.DateTimeExtensions.ToUnixMilliseconds(from))
                    .Append(Literals.EndAtQuery())
                    .Append(TradingPlatform.BusinessLayer.DateTimeExtensions.ToUnixMilliseconds(to))
                    .Append(Literals.CurrentPageQuery())
                    .Append(page)
                    .Append(Literals.PageSizeQuery())
                    .Append(pageSize);

                Result<Page<Order>> response = this.Get<Page<Order>>(builder.ToString(), token);

                message = response.FormattedMessage;

                return response.Data;
            }, pageSize, token);

            error = message;

            return orders;
        }

        /// <summary>
        /// Shares StopOrdersPath with GetStopOrders and only adds the start and end bounds. Unlike
        /// the order and fill history queries, it does not wait on a rate limiter.
        /// </summary>
        internal Order[] GetStopOrderHistory(AccountType accountType, DateTime from, DateTime to, CancellationToken token, out string error)
        {
            string message = string.Empty;
            int pageSize = 500;

            Order[] orders = this.LoadPages<Order>(page =>
            {
                StringBuilder builder = new StringBuilder().Append(Config.RestAPI)
                    .Append(Literals.StopOrdersPath())
                    .Append(Literals.TradeTypeQuery())
                    .Append(TradingPlatform.BusinessLayer.EnumExtensions.GetEnumMember(accountType))
                    .Append(Literals.StartAtQuery())
                    .Append(TradingPlatform.BusinessLayer.DateTimeExtensions.ToUnixMilliseconds(from))
                    .Append(Literals.EndAtQuery())
                    .Append(TradingPlatform.BusinessLayer.DateTimeExtensions.ToUnixMilliseconds(to))
                    .Append(Literals.CurrentPageQuery())
                    .Append(page)
                    .Append(Literals.PageSizeQuery())
                    .Append(pageSize);

                Result<Page<Order>> response = this.Get<Page<Order>>(builder.ToString(), token);

                message = response.FormattedMessage;

                return response.Data;
            }, pageSize, token);

            error = message;

            return orders;
        }

        /// <summary>
        /// Follows the same paged, time-bounded pattern as the order history, but throttled by the
        /// separate FillsHistory limiter.
        /// </summary>
        internal Fill[] GetFills(AccountType accountType, DateTime from, DateTime to, CancellationToken token, out string error)
        {
            string message = string.Empty;
            int pageSize = 500;

            Fill[] fills = this.LoadPages<Fill>(page =>
            {
                RateLimiters.FillsHistory.Wait(token);

                StringBuilder builder = new StringBuilder().Append(Config.RestAPI)
                    .Append(Literals.FillsPath())
                    .Append(Literals.TradeTypeQuery())
                    .Append(TradingPlatform.BusinessLayer.EnumExtensions.GetEnumMember(accountType))
                    .Append(Literals.StartAtQuery())
                    .Append(TradingPlatform.BusinessLayer.DateTimeExtensions.ToUnixMilliseconds(from))
                    .Append(Literals.EndAtQuery())
                    .Append(TradingPlatform.BusinessLayer.DateTimeExtensions.ToUnixMilliseconds(to))
                    .Append(Literals.CurrentPageQuery())
                    .Append(page)
                    .Append(Literals.PageSizeQuery())
                    .Append(pageSize);

                Result<Page<Fill>> response = this.Get<Page<Fill>>(builder.ToString(), token);

                message = response.FormattedMessage;

                return response.Data;
            }, pageSize, token);

            error = message;

            return fills;
        }

        internal PlaceOrderResponse PlaceOrder(PlaceOrderRequest request, CancellationToken token)
        {
            // Whether MarginMode has a value picks the endpoint: any margin mode goes to the
            // margin order path, and null goes to the plain order path.
            string url = request.MarginMode.HasValue ?
                Config.RestAPI + Literals.PlaceMarginOrderPath() :
                Config.RestAPI + Literals.PlaceOrderPath();

            // The request object is posted as the body, together with Config.BrokerInfo.
            Result<PlaceOrderResponse> orderResponse = this.Post<PlaceOrderResponse>(url, request, token, Config.BrokerInfo);

            // OrderId is null when the post returned no data, and the message and code are copied
            // through unchanged.
            return new PlaceOrderResponse() { ErrorMessage = orderResponse.FormattedMessage, ErrorCode = orderResponse.Code, OrderId = orderResponse.Data?.OrderId };
        }

        /// <summary>
        /// Sends one subscription each for balances, orders and positions.
        /// </summary>
        protected override void Subscribe()
        {
            Send(CreateSubscription(true, Literals.BalanceTopic()));
            Send(CreateSubscription(true, Literals.OrderTopic()));
            Send(CreateSubscription(true, Literals.PositionTopic()));
        }

        /// <summary>
        /// The topic is compared with each of the three subscribed literals in turn. Any other
        /// topic falls through silently, and each event is raised synchronously on the thread that
        /// delivered the message.
        /// </summary>
        protected override void OnMessage(string topic, string subject, JObject message)
        {
            if (topic == Literals.BalanceTopic())
            {
                // A missing data token or a payload that deserializes to null leaves balance null,
                // and that message is dropped without raising the event.
                BalanceChange? balance = message.SelectToken(Literals.DataToken())?.ToObject<BalanceChange>();

                if (balance != null)
                {
                    BalanceUpdated?.Invoke(balance);
                }
            }
            else if (topic == Literals.OrderTopic())
            {
                // Applies the same null handling as for balances, mapping the data token to an
                // OrderChange.
                OrderChange? order = message.SelectToken(Literals.DataToken())?.ToObject<OrderChange>();

                if (order != null)
                {
                    OrderUpdated?.Invoke(order);
                }
            }
            else if (topic == Literals.PositionTopic())
            {
                // Applies the same null handling again, for position payloads.
                PositionChange? position = message.SelectToken(Literals.DataToken())?.ToObject<PositionChange>();

                if (position != null)
                {
                    PositionUpdated?.Invoke(position);
                }
            }
        }
    }
}
