/*
 * Signs and sends private account and order commands to the exchange's trading endpoint and
 * returns typed results. Each public query or order method packs a command name and its parameters
 * into a request and hands it to RequestAsync from the base class. ProcessRequest, overriding the
 * base, holds a one-slot semaphore while SendSigned builds the form body, signs it with the secret
 * and posts it, storing the raw reply text or an error message in the request's Response. State
 * shared across calls is the rising nonce, one stopwatch and the last measured round-trip time.
 * CheckConnection blocks on a balance query and records in IsAuthorized whether it succeeded.
 */
namespace PoloniexVendor.PoloniexAPI.Clients.Core
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using System.Net.Http;
    using System.Security.Cryptography;
    using System.Text;
    using System.Threading;
    using System.Threading.Tasks;
    using global::PoloniexVendor.PoloniexAPI.Utilities;
    using 낷;
    using Trade = global::PoloniexVendor.PoloniexAPI.PoloniexTrade;

    /// <summary>
    /// Holds one key and secret per instance, and every request made through an instance shares its
    /// nonce sequence and its lock, so separate instances count their nonces independently.
    /// </summary>
    internal class TradingClient : ApiClientBase
    {
        #region Fields

        /// <summary>
        /// Sent with every request in a content header; the secret is used in this class only as
        /// the HMAC key in Sign.
        /// </summary>
        private readonly string apiKey;
        private readonly string apiSecret;
        /// <summary>
        /// Seeded in the constructor from DateTime.UtcNow.Ticks and raised by one before each
        /// request, so a new instance starts above nonces an earlier instance sent, as long as the
        /// clock has moved forward. Tick counts are near 10^18, well below long.MaxValue (about
        /// 9.2e18).
        /// </summary>
        private long nonce;
        /// <summary>
        /// One slot means at most one signed request is in flight, which also keeps
        /// requestStopwatch from being used by two sends at once.
        /// </summary>
        private readonly SemaphoreSlim requestLock = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Duration of the most recent send that did not throw, in Stopwatch ticks (units of
        /// 1/Stopwatch.Frequency seconds, not DateTime ticks); written with Interlocked.Exchange so
        /// readers on other threads see a whole 64-bit value.
        /// </summary>
        public long LastRequestTicks;
        /// <summary>
        /// A single instance reused for every request; its Start, Stop and Reset run under
        /// requestLock, so each reading covers just one send.
        /// </summary>
        private Stopwatch requestStopwatch;

        #endregion

        #region Consts

        private const string TradingApiPath = "/tradingApi";
        private const string ReturnBalancesCommand = "returnBalances";
        private const string ReturnCompleteBalancesCommand = "returnCompleteBalances";
        private const string ReturnAvailableAccountBalancesCommand = "returnAvailableAccountBalances";
        private const string ReturnMarginAccountSummaryCommand = "returnMarginAccountSummary";
        private const string ReturnDepositAddressesCommand = "returnDepositAddresses";
        private const string ReturnDepositsWithdrawalsCommand = "returnDepositsWithdrawals";
        private const string ReturnFeeInfoCommand = "returnFeeInfo";
        private const string ReturnOpenOrdersCommand = "returnOpenOrders";
        private const string ReturnTradeHistoryCommand = "returnTradeHistory";
        private const string ReturnOrderTradesCommand = "returnOrderTrades";
        private const string ReturnOrderStatusCommand = "returnOrderStatus";
        private const string GetMarginPositionCommand = "getMarginPosition";
        private const string BuyCommand = "buy";
        private const string SellCommand = "sell";
        private const string MarginBuyCommand = "marginBuy";
        private const string MarginSellCommand = "marginSell";
        private const string StopLimitBuyCommand = "stopLimitBuy";
        private const string StopLimitSellCommand = "stopLimitSell";
        private const string CancelOrderCommand = "cancelOrder";
        private const string CloseMarginPositionCommand = "closeMarginPosition";
        private const string MoveOrderCommand = "moveOrder";
        private const string ReturnTradableBalancesCommand = "returnTradableBalances";

        private const string NonceKey = "nonce";
        private const string RateKey = "rate";
        private const string StopRateKey = "stopRate";
        private const string AmountKey = "amount";
        private const string AccountKey = "account";
        /// <summary>
        /// Public order options: the chosen name is sent as its own parameter with value 1, so
        /// passing PostOnly puts postOnly=1 in the body.
        /// </summary>
        public const string FillOrKill = "fillOrKill";
        public const string ImmediateOrCancel = "immediateOrCancel";
        public const string PostOnly = "postOnly";

        #endregion

        /// <summary>
        /// Nothing is sent here and key and secret are stored unchecked; a null secret would first
        /// fail in Sign, where Encoding.UTF8.GetBytes throws on null.
        /// </summary>
        public TradingClient(HttpClient client, string key, string secret) : base(client)
        {
            this.apiKey = key;
            this.apiSecret = secret;

            this.requestStopwatch = new Stopwatch();
            this.nonce = DateTime.UtcNow.Ticks;
        }

        /// <summary>
        /// Blocks on the available-balances query through Result, so a failure arrives wrapped in
        /// an AggregateException; it is logged, IsAuthorized is cleared and the same exception is
        /// rethrown. IsAuthorized becomes true only when the query and GetBody return without
        /// throwing.
        /// </summary>
        public void CheckConnection()
        {
            try
            {
                _ = this.GetAvailableAccountBalances().Result;
            }
            catch (Exception e)
            {
                global::TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(e);
                this.IsAuthorized = false;
                throw;
            }

            this.IsAuthorized = true;
        }

        //1
        public async Task<Dictionary<string, double>> GetBalances()
        {
            // Every query below has this shape: send the command with its parameters, then pass
            // the typed response to GetBody from the base class.
            ApiResponse<Dictionary<string, double>> response = await this.RequestAsync<Dictionary<string, double>>(ReturnBalancesCommand);
            return this.GetBody(response);
        }

        //2
        public async Task<Dictionary<string, CompleteBalance>> GetCompleteBalances()
        {
            ApiResponse<Dictionary<string, CompleteBalance>> response = await this.RequestAsync<Dictionary<string, CompleteBalance>>(ReturnCompleteBalancesCommand);
            return this.GetBody(response);
        }

        //3
        public async Task<AvailableAccountBalances> GetAvailableAccountBalances()
        {
            ApiResponse<AvailableAccountBalances> response = await this.RequestAsync<AvailableAccountBalances>(ReturnAvailableAccountBalancesCommand);
            return this.GetBody(response);
        }

        //4
        public async Task<MarginAccountSummary> GetMarginAccountSummary()
        {
            ApiResponse<MarginAccountSummary> response = await this.RequestAsync<MarginAccountSummary>(ReturnMarginAccountSummaryCommand);
            return this.GetBody(response);
        }

        //5
        public async Task<Dictionary<string, string>> GetDepositAddresses()
        {
            ApiResponse<Dictionary<string, string>> response = await this.RequestAsync<Dictionary<string, string>>(ReturnDepositAddressesCommand);
            return this.GetBody(response);
        }

        //6
        public async Task<Dictionary<string, List<DepositWithdrawal>>> GetDepositsWithdrawals(int start, int end)
        {
            // start and end go out as plain ints under the base's StartKey and EndKey, placed
            // after the nonce and command pairs in that order.
            ApiResponse<Dictionary<string, List<DepositWithdrawal>>> response = await this.RequestAsync<Dictionary<string, List<DepositWithdrawal>>>(ReturnDepositsWithdrawalsCommand, new RequestParameter(StartKey, start), new RequestParameter(EndKey, end));
            return this.GetBody(response);
        }

        //7
        public async Task<FeeInfo> GetFeeInfo()
        {
            ApiResponse<FeeInfo> response = await this.RequestAsync<FeeInfo>(ReturnFeeInfoCommand);
            return this.GetBody(response);
        }

        //8
        public async Task<TradableBalances> GetTradableBalances()
        {
            ApiResponse<TradableBalances> response = await this.RequestAsync<TradableBalances>(ReturnTradableBalancesCommand);
            return this.GetBody(response);
        }

        //9
        public async Task<Dictionary<string, List<OpenOrder>>> GetOpenOrders()
        {
            // Requests every pair at once through the base's AllCurrencyPairs value rather than
            // one pair.
            ApiResponse<Dictionary<string, List<OpenOrder>>> response = await this.RequestAsync<Dictionary<string, List<OpenOrder>>>(ReturnOpenOrdersCommand, new RequestParameter(CurrencyPairKey, AllCurrencyPairs));
            return this.GetBody(response);
        }

        //10
        public async Task<Dictionary<string, List<Trade>>> GetTradeHistory(int start, int end)
        {
            // Array order here is the order of the pairs in the signed body.
            var parameters = new[]
            {
                new RequestParameter(CurrencyPairKey, AllCurrencyPairs),
                new RequestParameter(StartKey, start),
                new RequestParameter(EndKey, end)
            };

            ApiResponse<Dictionary<string, List<Trade>>> response = await this.RequestAsync<Dictionary<string, List<Trade>>>(ReturnTradeHistoryCommand, parameters);
            return this.GetBody(response);
        }

        //11
        public async Task<List<Trade>> GetOrderTrades(long orderNumber)
        {
            var parameters = new[]
            {
                new RequestParameter(OrderNumberKey, orderNumber)
            };

            ApiResponse<List<Trade>> response = await this.RequestAsync<List<Trade>>(ReturnOrderTradesCommand, parameters);
            return this.GetBody(response);
        }

        /// <summary>
        /// Unlike the other queries, the reply is left as an untyped JObject for the caller to
        /// read.
        /// </summary>
        public async Task<Newtonsoft.Json.Linq.JObject> GetOrderStatus(long orderNumber)
        {
            var response = await this.RequestAsync<Newtonsoft.Json.Linq.JObject>(ReturnOrderStatusCommand, new RequestParameter(OrderNumberKey, orderNumber));
            return this.GetBody(response);
        }

        //12
        public async Task<List<MarginPosition>> GetMarginPositions()
        {
            ApiResponse<MarginPositions> response = await this.RequestAsync<MarginPositions>(GetMarginPositionCommand, new RequestParameter(CurrencyPairKey, AllCurrencyPairs));
            // Keeps only positions whose Side differs from its type's default value; the result
            // can be an empty list.
            List<MarginPosition> result = Enumerable.ToList(Enumerable.Where(this.GetBody(response).Positions, t => t.Side != default));
            return result;
        }

        /// <summary>
        /// 지정가 매수
        /// </summary>
        public async Task<OrderResult> Buy(string currencyPair, double rate, double amount, string option)
        {
            // option is used as a parameter name, not a value: with FillOrKill the body ends in
            // fillOrKill=1.
            var parametets = new[]
            {
                new RequestParameter(CurrencyPairKey, currencyPair),
                new RequestParameter(RateKey, rate),
                new RequestParameter(AmountKey, amount),
                new RequestParameter(option, 1)
            };

            var response = await this.RequestAsync<OrderResult>(BuyCommand, parametets);
            // An error string replaces the whole body with an OrderResult built by FromError;
            // otherwise the parsed body is marked Success. Every order method below applies the
            // same rule, so each returns an OrderResult in both cases.
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        /// <summary>
        /// 지정가 매도
        /// </summary>
        public async Task<OrderResult> Sell(string currencyPair, double rate, double amount, string option)
        {
            var parametets = new[]
            {
                new RequestParameter(CurrencyPairKey, currencyPair),
                new RequestParameter(RateKey, rate),
                new RequestParameter(AmountKey, amount),
                new RequestParameter(option, 1)
            };

            var response = await this.RequestAsync<OrderResult>(SellCommand, parametets);
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        /// <summary>
        /// 마진 매수
        /// </summary>
        public async Task<OrderResult> MarginBuy(string currencyPair, double rate, double amount)
        {
            // Unlike Buy and Sell, no option flag is taken; the body carries only pair, rate and
            // amount.
            var parametets = new[]
            {
                new RequestParameter(CurrencyPairKey, currencyPair),
                new RequestParameter(RateKey, rate),
                new RequestParameter(AmountKey, amount)
            };

            var response = await this.RequestAsync<OrderResult>(MarginBuyCommand, parametets);
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        /// <summary>
        /// 마진 매도
        /// </summary>
        public async Task<OrderResult> MarginSell(string currencyPair, double rate, double amount)
        {
            var parametets = new[]
            {
                new RequestParameter(CurrencyPairKey, currencyPair),
                new RequestParameter(RateKey, rate),
                new RequestParameter(AmountKey, amount)
            };

            var response = await this.RequestAsync<OrderResult>(MarginSellCommand, parametets);
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        /// <summary>
        /// 마진 포지션 종료
        /// </summary>
        public async Task<OrderResult> CloseMarginPosition(string currencyPair)
        {
            // Only the currency pair is sent; no rate or amount.
            var parametets = new[]
            {
                new RequestParameter(CurrencyPairKey, currencyPair)
            };

            var response = await this.RequestAsync<OrderResult>(CloseMarginPositionCommand, parametets);
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        /// <summary>
        /// 스탑 지정가 매수
        /// </summary>
        public async Task<OrderResult> StopLimitBuy(string currencyPair, double rate, double stopRate, double amount)
        {
            // stopRate goes between rate and amount; both prices are passed on as given, with no
            // check of how they relate.
            var parametets = new[]
            {
                new RequestParameter(CurrencyPairKey, currencyPair),
                new RequestParameter(RateKey, rate),
                new RequestParameter(StopRateKey, stopRate),
                new RequestParameter(AmountKey, amount)
            };

            var response = await this.RequestAsync<OrderResult>(StopLimitBuyCommand, parametets);
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        /// <summary>
        /// 스탑 지정가 매도
        /// </summary>
        public async Task<OrderResult> StopLimitSell(string currencyPair, double rate, double stopRate, double amount)
        {
            var parametets = new[]
            {
                new RequestParameter(CurrencyPairKey, currencyPair),
                new RequestParameter(RateKey, rate),
                new RequestParameter(StopRateKey, stopRate),
                new RequestParameter(AmountKey, amount)
            };

            var response = await this.RequestAsync<OrderResult>(StopLimitSellCommand, parametets);
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        /// <summary>
        /// 주문 취소
        /// </summary>
        public async Task<OrderResult> CancelOrder(long orderNumber)
        {
            // The order is identified by its number alone; no currency pair is sent.
            var parametets = new[]
            {
                new RequestParameter(OrderNumberKey, orderNumber)
            };

            var response = await this.RequestAsync<OrderResult>(CancelOrderCommand, parametets);
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        /// <summary>
        /// 주문 변경
        /// </summary>
        public async Task<OrderResult> MoveOrder(long orderNumber, double rate, double amount, string option)
        {
            // Sends the order number with the new rate and amount, plus the same name=1 flag
            // scheme as Buy and Sell.
            var parametets = new[]
            {
                new RequestParameter(OrderNumberKey, orderNumber),
                new RequestParameter(RateKey, rate),
                new RequestParameter(AmountKey, amount),
                new RequestParameter(option, 1)
            };

            var response = await this.RequestAsync<OrderResult>(MoveOrderCommand, parametets);
            if (!string.IsNullOrEmpty(response.Error))
            {
                response.Body = OrderResult.FromError(response.Error);
            }
            else
            {
                response.Body.Success = true;
            }
            return response.Body;
        }

        protected override async Task ProcessRequest(ApiRequest apiRequest)
        {
            // The exchange takes a key's nonces only rising: one signed request at a time, from its nonce to its answer.
            await this.requestLock.WaitAsync();
            try
            {
                await this.SendSigned(apiRequest);
            }
            finally
            {
                this.requestLock.Release();
            }
        }

        /// <summary>
        /// Must run only under requestLock, as ProcessRequest calls it: the order in which nonces
        /// reach the exchange and the shared stopwatch both depend on one request at a time.
        /// </summary>
        private async Task SendSigned(ApiRequest apiRequest)
        {
            var returned = new StringBuilder();
            // The nonce pair comes first and is incremented before use: with a stored value of
            // 1000 the first request sends 1001 and the next 1002.
            returned.Append(NonceKey).Append('=').Append(Interlocked.Increment(ref this.nonce));
            returned.Append('&');
            returned.Append(CommandKey).Append('=').Append(apiRequest.Endpoint);

            // Parameters are appended in list order as name=value, joined by '&', so the text that
            // is signed is exactly the text that is sent.
            for (var i = 0; i < apiRequest.Parameters.Count; ++i)
            {
                var param = apiRequest.Parameters[i];

                returned.Append('&');
                returned.Append(param.Name)
                        .Append('=')
                        .Append(param.Value);
            }

            var content = returned.ToString();

            var contentLength = 0;

            // Sign fills contentLength with the UTF-8 byte count, which exceeds content.Length
            // when the text holds non-ASCII characters.
            var sign = this.Sign(content, ref contentLength);

            // A relative path, resolved against the HttpClient's base address.
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, TradingApiPath);
            // StringContent defaults to UTF-8 and text/plain; ContentType below replaces that
            // media type, and ContentLength is set to the byte count that was signed, which
            // matches the UTF-8 body.
            request.Content = new StringContent(content);
            request.Content.Headers.Add(KeyHeader, this.apiKey);
            request.Content.Headers.Add(SignHeader, sign);
            request.Content.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue(FormContentType);
            request.Content.Headers.ContentLength = contentLength;

            // Logs the nonce just used; reading this.nonce again gives the same value because no
            // other request can increment it while the lock is held.
            PoloniexAPIUtilities.LogMessage(RequestLogFormat, DateTime.UtcNow, apiRequest.Endpoint, this.nonce);

            // Timing starts after signing and logging, and stops when SendAsync completes, before
            // the body is read as a string.
            this.requestStopwatch.Start();

            try
            {
                // Blocks on Result inside an async method, with cancellation from
                // ApiConnection.ConnectionCancellationToken; failures surface as
                // AggregateException, which is why the catch prefers InnerException's message.
                HttpResponseMessage messag = this.httpClient.SendAsync(request, ApiConnection.ConnectionCancellationToken).Result;
                this.requestStopwatch.Stop();
                Interlocked.Exchange(ref this.LastRequestTicks, this.requestStopwatch.ElapsedTicks);
                // Reset zeroes the elapsed time so the next Start begins fresh; if SendAsync
                // throws, these lines are skipped and LastRequestTicks keeps its previous value.
                this.requestStopwatch.Reset();

                apiRequest.Response = await messag.Content.ReadAsStringAsync();
            }
            catch (Exception e)
            {
                // Send failures are not rethrown: the message text takes the place of the reply
                // body in Response.
                apiRequest.Response = e.InnerException != null ? e.InnerException.Message : e.Message;
            }
        }

        /// <summary>
        /// HMAC-SHA512 keyed with the UTF-8 bytes of the secret over the UTF-8 bytes of the body;
        /// length comes back through ref so the caller sets Content-Length from exactly the bytes
        /// signed.
        /// </summary>
        private string Sign(string text, ref int length)
        {
            using (var hmac = new HMACSHA512(Encoding.UTF8.GetBytes(this.apiSecret)))
            {
                var message = Encoding.UTF8.GetBytes(text);
                length = message.Length;
                // The 64-byte hash becomes BitConverter's uppercase hex pairs joined by hyphens
                // (191 characters), then goes through the separator replacement and ToLower before
                // being sent in the signature header.
                return BitConverter.ToString(hmac.ComputeHash(message)).Replace(HexSeparator, NoSeparator).ToLower();
            }
        }
    }
}
