/*
 * An authenticated JSON-RPC client extends the base socket client with a login step, typed request
 * wrappers and typed handling of incoming messages. Connecting runs the base connect and then
 * Authenticate, which stores the session whose access token later goes into subscription requests.
 * Channel messages are routed by their first two dot-separated segments into two typed events. RPC
 * replies are deserialized into a typed result envelope chosen by the original request's method,
 * and everything unmatched falls through to the base class. A stopwatch started in the
 * outgoing-request hook and stopped in the response handler sets PingTime.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace 냎
{
    internal partial class DeribitApiClient(string address, string key, string secret) : DeribitSocketClient(address)
    {
        /// <summary>
        /// Sent unchanged as one of the login parameters in Authenticate, next to the signature
        /// built from the stored secret.
        /// </summary>
        private readonly string apiKey = key;
        /// <summary>
        /// The secret is passed through DeribitLoginSigner.낒 once here, and that result is what later signs every
        /// login request.
        /// </summary>
        private readonly string apiSecret = DeribitLoginSigner.낒(secret);
        /// <summary>
        /// Written only by Authenticate after a reply that carries a non-empty access token, so a
        /// failed login keeps any earlier session; SendSubscription reads its token.
        /// </summary>
        private DeribitAuth session;
        /// <summary>
        /// Restarted by the request hook below for one request method and stopped by the response
        /// handler for the same method; the elapsed time becomes PingTime.
        /// </summary>
        private readonly Stopwatch pingStopwatch = new();

        /// <summary>
        /// Raised from the channel handler with each message whose two-segment channel key matches
        /// the first case, deserialized as a ticker.
        /// </summary>
        public event Action<DeribitTicker> 났냱;
        /// <summary>
        /// Raised from the channel handler with each message whose two-segment channel key matches
        /// the second case, deserialized as a trade.
        /// </summary>
        public event Action<DeribitTrade> 났냠;

        /// <summary>
        /// Login only runs after the base connect returns true with no error, so a failed
        /// connection never sends credentials.
        /// </summary>
        internal override bool 낿(CancellationToken cancellationToken, out DeribitError error)
        {
            var result = base.낿(cancellationToken, out error);
            if (error != null || !result)
                return false;

            var auth = this.Authenticate(cancellationToken, out error);
            if (error != null)
                return false;

            // Both values are known to be true only if Authenticate also succeeded; Authenticate
            // can return false with a null error when the reply has no token, and that case is
            // caught here rather than by the error check above.
            return result & auth;
        }

        internal override void 낿()
        {
            base.낿();
        }

        /// <summary>
        /// A channel such as "a.b.c" is reduced to the key "a.b", so deeper segments do not affect
        /// routing; a channel with no dot is dropped here and never reaches the base handler.
        /// </summary>
        protected override void 낿(string channel, JToken token)
        {
            var channelParts = channel.Split('.');
            if (channelParts.Length <= 1)
                return;

            var key = channelParts[0] + '.' + channelParts[1];

            switch (key)
            {
                case 냎낣.냎낞:
                    var ticker = token.ToObject<DeribitTicker>();
                    // The handler is copied to a local first, so an unsubscribe on another thread
                    // between the null check and the call cannot leave a null delegate to invoke.
                    var tickerHandler = 났냱;
                    tickerHandler?.Invoke(ticker);
                    break;
                case 냎낣.냎낮:
                    var trade = token.ToObject<DeribitTrade>();
                    var tradeHandler = 났냠;
                    tradeHandler?.Invoke(trade);
                    break;
                default:
                    base.낿(channel, token);
                    break;
            }
        }

        /// <summary>
        /// The request's method decides which typed envelope the raw reply becomes; each wrapper
        /// below then reads .Result from that envelope, so a method added here needs a matching
        /// wrapper type.
        /// </summary>
        protected override void 낿(DeribitPendingRequest<DeribitResponse> message, JContainer data)
        {
            switch (message.Method)
            {
                case 냎낣.냎낒낿:
                    message.Response = data.ToObject<DeribitRpcResult<DeribitAccountSummary>>();
                    break;
                case 냎낣.냎낒낒:
                    message.Response = data.ToObject<DeribitRpcResult<DeribitOrder[]>>();
                    break;
                case 냎낣.냎낒낭:
                    // The stopwatch is stopped only if the request hook started it, so a reply
                    // arriving without a matching start leaves PingTime unchanged.
                    if (this.pingStopwatch.IsRunning)
                    {
                        this.pingStopwatch.Stop();
                        this.PingTime = this.pingStopwatch.Elapsed;
                    }

                    message.Response = data.ToObject<DeribitRpcResult<DeribitPosition[]>>();
                    break;
                case 냎낣.냎낒냶:
                    message.Response = data.ToObject<DeribitRpcResult<DeribitAuth>>();
                    break;
                case 냎낣.냎낒냎:
                    message.Response = data.ToObject<DeribitRpcResult<DeribitTradeHistory>>();
                    break;
                case 냎낣.냎낒낰:
                    message.Response = data.ToObject<DeribitRpcResult<DeribitPage<DeribitDeposit>>>();
                    break;
                case 냎낣.냎낒넌:
                    message.Response = data.ToObject<DeribitRpcResult<DeribitPage<DeribitTransfer>>>();
                    break;
                case 냎낣.냎낒낣:
                    message.Response = data.ToObject<DeribitRpcResult<DeribitPage<DeribitWithdrawal>>>();
                    break;
                default:
                    base.낿(message, data);
                    break;
            }
        }

        /// <summary>
        /// For the one method that is timed, this hook restarts the stopwatch and returns without
        /// calling the base hook; every other request goes to the base.
        /// </summary>
        protected override void 낿(DeribitRequest patient)
        {
            if (patient.Method == 냎낣.냎낒낭)
            {
                this.pingStopwatch.Restart();
                return;
            }

            base.낿(patient);
        }

        /// <summary>
        /// Each typed wrapper below builds a parameter dictionary, sends it through the generic
        /// request helper and unwraps the envelope, passing any failure back through error.
        /// </summary>
        internal DeribitAccountSummary 낿(CancellationToken cancellationToken, CurrencyType currency, bool extended, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낒낿,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎넁] = currency.GetEnumMember(),
                    [냎낣.냎낒냯] = extended
                }
            };
            var result = this.낿<DeribitAccountSummary>(request, cancellationToken, out error);
            // The result is null when either the envelope or its Result is missing, so callers
            // must check error as well as the return value.
            return result?.Result != null ? result.Result : null;
        }

        internal DeribitOrder[] 낿(CancellationToken cancellationToken, CurrencyType currency, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낒낒,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎넁] = currency.GetEnumMember()
                }
            };
            var result = this.낿<DeribitOrder[]>(request, cancellationToken, out error);
            return result?.Result != null ? result.Result : null;
        }

        internal DeribitPosition[] 낒(CancellationToken cancellationToken, CurrencyType currency, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낒낭,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎넁] = currency.GetEnumMember()
                }
            };
            var result = this.낿<DeribitPosition[]>(request, cancellationToken, out error);
            return result?.Result != null ? result.Result : null;
        }

        /// <summary>
        /// fromDate and toDate are passed as the raw long values given, and sorting is sent as its
        /// enum member string rather than its numeric value.
        /// </summary>
        internal DeribitTradeHistory 낿(CancellationToken cancellationToken, string symbol, long fromDate, long toDate, int count, bool includeOld, DeribitSorting sorting, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낒냎,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎냪] = symbol,
                    [냎낣.냎냟] = fromDate,
                    [냎낣.냎넑] = toDate,
                    [냎낣.냎났] = count,
                    [냎낣.냎낡] = includeOld,
                    [냎낣.냎낲] = sorting.GetEnumMember()
                }
            };
            var result = this.낿<DeribitTradeHistory>(request, cancellationToken, out error);
            return result?.Result != null ? result.Result : null;
        }

        /// <summary>
        /// count and offset page through the results; only the page's Data array is returned, so
        /// any other page fields are discarded.
        /// </summary>
        internal DeribitDeposit[] 낿(CancellationToken cancellationToken, CurrencyType currency, int count, int offset, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낒낰,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎넁] = currency.GetEnumMember(),
                    [냎낣.냎났] = count,
                    [냎낣.냎낒냬] = offset
                }
            };
            var result = this.낿<DeribitPage<DeribitDeposit>>(request, cancellationToken, out error);
            // A null page gives null; a page with null Data also yields null.
            return result?.Result != null ? result.Result.Data : null;
        }

        internal DeribitTransfer[] 낒(CancellationToken cancellationToken, CurrencyType currency, int count, int offset, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낒넌,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎넁] = currency.GetEnumMember(),
                    [냎낣.냎났] = count,
                    [냎낣.냎낒냬] = offset
                }
            };
            var result = this.낿<DeribitPage<DeribitTransfer>>(request, cancellationToken, out error);
            return result?.Result != null ? result.Result.Data : null;
        }

        internal DeribitWithdrawal[] 낭(CancellationToken cancellationToken, CurrencyType currency, int count, int offset, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낒낣,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎넁] = currency.GetEnumMember(),
                    [냎낣.냎났] = count,
                    [냎낣.냎낒냬] = offset
                }
            };
            var result = this.낿<DeribitPage<DeribitWithdrawal>>(request, cancellationToken, out error);
            return result?.Result != null ? result.Result.Data : null;
        }

        internal bool 낿(CancellationToken cancellationToken, string instrumentName, double amount, DeribitSide side, DeribitOrderType orderType, DeribitTimeInForce timeInForce, double price, double triggerPrice, bool postOnly,
            bool reduceOnly, DeribitTriggerType trigger, string label, out DeribitError error)
        {
            // Any side other than Buy selects the second method, so the side itself is never sent
            // as a parameter.
            var method = side == DeribitSide.Buy ? 냎낣.냎냽 : 냎낣.냎낝;
            var request = new DeribitRequest
            {
                Method = method,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎냪] = instrumentName,
                    [냎낣.냎낒납] = amount,
                    [냎낣.냎냋] = orderType.GetEnumMember(),
                    [냎낣.냎낒낷] = label,
                    [냎낣.냎낒냂] = timeInForce.GetEnumMember(),
                    [냎낣.냎낒낤] = postOnly,
                    [냎낣.냎낒냭] = reduceOnly,
                    [냎낣.냎낒너] = trigger.GetEnumMember()
                }
            };

            // NaN means "not given": a market order called with price NaN sends no price key at
            // all, while any other value, including 0, is sent as is.
            if (!double.IsNaN(price))
                request.Params[냎낣.냎낒난] = price;

            if (!double.IsNaN(triggerPrice))
                request.Params[냎낣.냎낒냣] = triggerPrice;

            var result = this.낿(request, cancellationToken, out error);
            // Success needs both no error and a non-null reply; the reply's content is not
            // inspected.
            return error == null && result != null;
        }

        /// <summary>
        /// Edits by order id only; the instrument, type and time-in-force cannot be changed here,
        /// and price and triggerPrice follow the same NaN rule as order placement.
        /// </summary>
        internal bool 낿(CancellationToken cancellationToken, string orderId, double amount, double price, double triggerPrice, bool postOnly, bool reduceOnly, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낹,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎낒넎] = orderId,
                    [냎낣.냎낒납] = amount,
                    [냎낣.냎낒낤] = postOnly,
                    [냎낣.냎낒냭] = reduceOnly
                }
            };

            if (!double.IsNaN(price))
            {
                request.Params[냎낣.냎낒난] = price;
            }

            if (!double.IsNaN(triggerPrice))
            {
                request.Params[냎낣.냎낒냣] = triggerPrice;
            }

            var result = this.낿(request, cancellationToken, out error);
            return error == null && result != null;
        }

        internal bool 낿(CancellationToken cancellationToken, string orderId, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낥,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎낒넎] = orderId,
                }
            };

            var result = this.낿(request, cancellationToken, out error);
            return error == null && result != null;
        }

        /// <summary>
        /// Market close passes NaN so ClosePosition sends no price.
        /// </summary>
        internal bool 낒(CancellationToken cancellationToken, string instrumentName, out DeribitError error)
        {
            return this.ClosePosition(cancellationToken, instrumentName, DeribitOrderType.Market, double.NaN, out error);
        }

        /// <summary>
        /// Limit close sends the given price through ClosePosition.
        /// </summary>
        internal bool 낿(CancellationToken cancellationToken, string instrumentName, double price, out DeribitError error)
        {
            return this.ClosePosition(cancellationToken, instrumentName, DeribitOrderType.Limit, price, out error);
        }

        /// <summary>
        /// The order type is a fixed constant rather than a caller-chosen DeribitOrderType, and no
        /// price is sent.
        /// </summary>
        internal bool 낭(CancellationToken cancellationToken, string instrumentName, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낼,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎냪] = instrumentName,
                    [냎낣.냎냋] = 냎낣.냎낒냤
                }
            };
    
            var result = this.낿(request, cancellationToken, out error);
            return error == null && result != null;
        }

        /// <summary>
        /// Shared by the market and limit close methods; the price key is added only when price is
        /// not NaN.
        /// </summary>
        private bool ClosePosition(CancellationToken cancellationToken, string instrumentName, DeribitOrderType orderType, double price, out DeribitError error)
        {
            var request = new DeribitRequest
            {
                Method = 냎낣.냎냥,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎냪] = instrumentName,
                    [냎낣.냎냋] = orderType.GetEnumMember()
                }
            };

            if (!double.IsNaN(price))
                request.Params[냎낣.냎낒난] = price;

            var result = this.낿(request, cancellationToken, out error);
            return error == null && result != null;
        }

        internal void 낒()
        {
            this.SendSubscription(냎낣.냎냹);
        }

        internal void 낭()
        {
            this.SendSubscription(냎낣.냎넉);
        }

        /// <summary>
        /// Both subscription methods share this payload and differ only in method; the channel list
        /// is fixed, so callers cannot choose channels.
        /// </summary>
        private void SendSubscription(string method)
        {
            var subscriptionRequest = new DeribitRequest
            {
                Method = method,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎냜] = new[] { 냎낣.냎낒냡, 냎낣.냎낒낙, 냎낣.냎낒낗, 냎낣.냎낒냕 },
                    [냎낣.냎낒냀] = session?.AccessToken ?? string.Empty
                }
            };
            냟냕.낿(subscriptionRequest);
        }

        private bool Authenticate(CancellationToken cancellationToken, out DeribitError error)
        {
            // The platform clock supplies the time, converted to Unix milliseconds, so the signed
            // timestamp follows that clock rather than the machine's own.
            DateTimeOffset now = new DateTimeOffset(Core.Instance.TimeUtils.DateTimeUtcNow);
            var timestamp = now.ToUnixTimeMilliseconds();
            var nonce = 냎낣.냎낒냞;
            var data = 냎낣.냎냻;
            // The signed text joins timestamp, nonce and data with newlines; for a timestamp of
            // 1234 it is "1234\n" + nonce + "\n" + data, and the same three values are also sent
            // as separate parameters below.
            var signature = DeribitLoginSigner.낿(this.apiSecret, $"{timestamp}\n{nonce}\n{data}");
            var request = new DeribitRequest
            {
                Method = 냎낣.냎낒냶,
                Params = new Dictionary<string, object>
                {
                    [냎낣.냎낒넄] = 냎낣.냎낒냮,
                    [냎낣.냎낒냴] = this.apiKey,
                    [냎낣.냎낒냖] = timestamp,
                    [냎낣.냎낒냄] = signature,
                    [냎낣.냎낒냋] = nonce,
                    [냎낣.냎냴] = data,
                    [냎낣.냎낒낟] = 냎낣.냎낒냆
                }
            };
            var result = this.낿<DeribitAuth>(request, cancellationToken, out error);
            if (error != null)
                return false;

            // A reply without an access token counts as failure but leaves error null, which the
            // connect override handles through its final return.
            if (result == null || string.IsNullOrEmpty(result?.Result?.AccessToken))
                return false;

            this.session = result?.Result;
            return true;
        }
    }
}
