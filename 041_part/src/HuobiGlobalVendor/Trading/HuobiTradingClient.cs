/*
 * Gives a trading client for one exchange account, over request calls and a private stream. Each
 * request method builds a URI from a path, optional parameters and the current UTC time, then
 * hands it to Send or SendPost, which return the parsed result and put any error text in the out
 * parameter. On the stream side, Authenticate signs and sends a login request, the subscribe
 * methods register or remove three channels, and OnStreamData routes each incoming message to one
 * of three events by its runtime type.
 */
namespace HuobiGlobalVendor.Trading
{
    using System;
    using System.Collections.Generic;
    using System.Net.Http;
    using System.Threading;
    using HuobiGlobalVendor.Common;
    using HuobiGlobalVendor.Resources;
    using HuobiGlobalVendor.SignGeneration;
    using StreamConnectionManager.Abstractions;
    using StreamConnectionManager.Models;
    using TradingPlatform.BusinessLayer;

    internal class HuobiTradingClient : HuobiPrivateClientBase
    {
        /// <summary>
        /// Created once per client in the constructor, so each client instance has its own limits
        /// and two clients do not share them.
        /// </summary>
        private readonly HuobiRequestLimits requestLimits;

        /// <summary>
        /// Raised from OnStreamData for each HuobiOrderUpdate message, and only when a handler is
        /// attached.
        /// </summary>
        internal event Action<HuobiOrderUpdate> OrderChanged;

        internal event Action<HuobiTradeUpdate> OrderTrade;

        internal event Action<HuobiStreamError> Error;

        public HuobiTradingClient(HuobiTradingConnectionInfo Info)
            : base(Info)
        {
            requestLimits = new HuobiRequestLimits();
        }

        /// <summary>
        /// Returns the accounts array from Send; on failure Error carries the message and the
        /// return value is whatever Send gives back.
        /// </summary>
        internal HuobiAccount[] GetAccounts(CancellationToken Token, out string Error)
        {
            string uri = RequestBuilder.Build(HttpMethod.Get, Literals.AccountsPath(), Core.Instance.TimeUtils.DateTimeUtcNow);

            return Send<HuobiAccount[]>(uri, Token, out Error);
        }

        internal HuobiAccountBalance GetAccountBalance(HuobiAccount Period, CancellationToken Token, out string Error)
        {
            // The account path is made by joining the prefix, the Id of the given account and the
            // balance suffix.
            string uri = RequestBuilder.Build(HttpMethod.Get, Literals.AccountPathPrefix() + Period.Id + Literals.BalancePathSuffix(), Core.Instance.TimeUtils.DateTimeUtcNow);

            return Send<HuobiAccountBalance>(uri, Token, out Error);
        }

        internal HuobiOrder[] GetOpenOrders(CancellationToken Token, out string Error)
        {
            // Error starts empty so that it stays empty when every page succeeds. On an error the
            // loop stops and returns the orders gathered so far along with that error.
            Error = string.Empty;
            string after = null;
            int limitPerPage = 500;
            List<HuobiOrder> all = new List<HuobiOrder>();
            bool needNextRequest = true;
            // Each pass fetches up to 500 orders. A full page means more may follow, so the loop
            // asks again from the last order of that page. It stops on an error, on an empty or
            // null page, or on a short page.
            while (needNextRequest)
            {
                var list = GetOpenOrders(Token, after, limitPerPage, out Error);
                if (!string.IsNullOrEmpty(Error))
                    break;
                if (list == null || list.Length == 0)
                    break;
                all.AddRange(list);
                // With 1200 open orders the pages are 500, 500 and 200, and the short third page
                // ends the loop. With exactly 1000, a third request is still sent, and its empty
                // reply ends the loop.
                needNextRequest = list.Length == limitPerPage;
                if (needNextRequest)
                    after = list[list.Length - 1].Id;
            }
            return all.ToArray();
        }

        internal HuobiOrder[] GetOpenOrders(CancellationToken Token, string After, int Limit, out string Error)
        {
            HuobiGlobalParametersCollection parameters = new HuobiGlobalParametersCollection(null)
                .AddParam(Literals.SizeParam(), Limit.ToString());
            // The first page sends only the size. Later pages add the cursor order Id and the next
            // direction, so the reply continues after that order.
            if (!string.IsNullOrEmpty(After))
            {
                parameters.AddParam(Literals.FromParam(), After);
                parameters.AddParam(Literals.DirectParam(), Literals.DirectNextValue());
            }
            var uri = RequestBuilder.Build(HttpMethod.Get, Literals.OpenOrdersPath(), Core.Instance.TimeUtils.DateTimeUtcNow, parameters);

            return Send<HuobiOrder[]>(uri, Token, out Error);
        }

        internal HuobiTrade[] GetTrades(HuobiSymbol Info, DateTime From, DateTime To, CancellationToken Token, out string Error)
        {
            // Every public call to GetTrades first waits on the history trades limit, with the
            // token passed to that wait, before the request goes out.
            requestLimits.GetHistoryTrades.Wait(Token);
            return GetTrades(Info, From, To, 500, Token, out Error);
        }

        private HuobiTrade[] GetTrades(HuobiSymbol Info, DateTime From, DateTime To, int limitPerPage, CancellationToken Token, out string Error)
        {
            // Both time bounds are sent as Unix milliseconds, and the page size is fixed at 500 by
            // the public overload. Only one page is requested, so no more than 500 trades come
            // back from one call.
            HuobiGlobalParametersCollection parameters = new HuobiGlobalParametersCollection(null)
                .AddParam(Literals.SymbolParam(), Info.HuobiSymbolId)
                .AddParam(Literals.StartTimeParam(), From.ToUnixMilliseconds().ToString())
                .AddParam(Literals.EndTimeParam(), To.ToUnixMilliseconds().ToString())
                .AddParam(Literals.DirectParam(), Literals.DirectNextValue())
                .AddParam(Literals.SizeParam(), limitPerPage.ToString());
            var uri = RequestBuilder.Build(HttpMethod.Get, Literals.MatchResultsPath(), Core.Instance.TimeUtils.DateTimeUtcNow, parameters);

            return Send<HuobiTrade[]>(uri, Token, out Error);
        }

        internal string PlaceOrder(HuobiPlaceOrderRequest Data, CancellationToken Token, out string Error)
        {
            var uri = RequestBuilder.Build(HttpMethod.Post, Literals.PlaceOrderPath(), Core.Instance.TimeUtils.DateTimeUtcNow);

            // The order request object is passed as the body, and the returned string is the reply
            // result from Send.
            return Send<string>(uri, Data, Token, out Error);
        }

        internal string CancelOrder(string Id, CancellationToken Token, out string Error)
        {
            // The order Id is placed inside the path between the prefix and the cancel suffix, and
            // no body is sent.
            var uri = RequestBuilder.Build(HttpMethod.Post, Literals.OrderPathPrefix() + Id + Literals.CancelPathSuffix(), Core.Instance.TimeUtils.DateTimeUtcNow);

            return SendPost<string>(uri, Token, out Error);
        }

        protected override bool Authenticate(string ClientKey, string UniqueCode, CancellationToken Token, out string Error)
        {
            string sign_version = Literals.SignatureVersionValue();
            string sign_method = Literals.SignatureMethodValue();
            // The timestamp string is made once and used both in the signed parameters and in the
            // request, so the signed values match the values sent.
            string time_stamp = Core.Instance.TimeUtils.DateTimeUtcNow.ToString(Literals.TimestampFormat());

            HuobiGlobalParametersCollection parameters = new HuobiGlobalParametersCollection(null)
                .AddParam(Literals.AccessKeyIdParam(), ClientKey)
                .AddParam(Literals.SignatureMethodParam(), sign_method)
                .AddParam(Literals.SignatureVersionParam(), sign_version)
                .AddParam(Literals.TimestampParam(), time_stamp);

            HuobiAuthRequest request = new HuobiAuthRequest()
            {
                Params = new HuobiAuthRequest.AuthParams()
                {
                    AuthType = Literals.AuthTypeValue(),
                    SignatureVersion = sign_version,
                    AccessKey = ClientKey,
                    Signature = HuobiSigner.Sign(UniqueCode, Literals.SignHttpMethod(), Connection.TradingWss.Host, Connection.TradingWss.PathAndQuery, parameters.BuildParams()),
                    SignatureMethod = sign_method,
                    Timestamp = time_stamp
                }
            };

            HuobiAuthResponse response = StreamManager.SendRequest(new StreamConnectionKey(ClientKey, null), request, Token) as HuobiAuthResponse;
            // A missing reply, or a reply of another type, counts as a failed login, and the error
            // names the connection.
            if (response == null)
            {
                Error = Literals.NoAuthResponsePrefix() + Connection.ConnectionName + Literals.NoAuthResponseSuffix();
                return false;
            }

            // Otherwise the result and error text come straight from the reply.
            Error = response.ErrorMessage;
            return response.IsSuccess;
        }

        internal override void SubscribeToStreams(CancellationToken Token)
        {
            UpdateSubscription(Token, false);
        }

        internal override void UnsubscribeFromStreams(CancellationToken Token)
        {
            UpdateSubscription(Token, true);
        }

        /// <summary>
        /// The same three channel entries are used to subscribe and to unsubscribe, so both calls
        /// always cover the same set. Each entry uses the API key as its topic.
        /// </summary>
        private void UpdateSubscription(CancellationToken Token, bool Unsubscribe = false)
        {
            StreamMetadata[] meta_data = new StreamMetadata[]
            {
                new StreamMetadata()
                {
                    Name = Literals.OrdersChannel(),
                    Topic = Connection.ApiKey,
                },
                new StreamMetadata()
                {
                    Name = Literals.TradesChannel(),
                    Topic = Connection.ApiKey,
                },
                new StreamMetadata()
                {
                    Name = Literals.ErrorsChannel(),
                    Topic = Connection.ApiKey,
                }
            };
            if (Unsubscribe)
                StreamManager.Unsubscribe(Listener, meta_data, null);
            else
                StreamManager.Subscribe(Listener, meta_data, null);
        }

        protected override void OnStreamData(StreamMetadata Type, object Data)
        {
            // Each message is tried against the three types in order, and the first match raises
            // its event. A message of any other type is dropped with no event.
            HuobiOrderUpdate call = Data as HuobiOrderUpdate;
            HuobiTradeUpdate call2 = Data as HuobiTradeUpdate;
            HuobiStreamError call3 = Data as HuobiStreamError;
            if (call != null)
            {
                OrderChanged?.Invoke(call);
            }
            else if (call2 != null)
            {
                OrderTrade?.Invoke(call2);
            }
            else if (call3 != null)
            {
                Error?.Invoke(call3);
            }
        }

        /// <summary>
        /// A new adapter object is made on each call.
        /// </summary>
        protected override IStreamConnectionAdapter CreateStreamAdapter() => new HuobiTradingStreamAdapter();
    }
}
