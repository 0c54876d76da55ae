/*
 * Wraps the exchange's REST and realtime WebSocket interfaces behind blocking calls. Public REST
 * reads go straight to MakeRequest. Account calls pass through MakeSignedRequest, which builds the
 * versioned path, signs it with HMAC-SHA256 and hands the message to that same MakeRequest, so
 * both kinds share one rate-limit state. Socket commands are serialized by SendCommand and paired
 * with their replies by the response waiter, which WebSocket_MessageReceived feeds. Table messages
 * instead become typed data messages raised through NewDataMessage.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Authentication;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Globalization;
using WebSocket4Net;
using Bitmex.Api.Extensions;
using Bitmex.Api.Business;
using Bitmex.Api.Business.Commands;
using Bitmex.Api.Business.Requests;
using Bitmex.Api.Business.Commands.Arguments;
using Bitmex.Api.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Mitano.Utilities.ResponseWaiter;


namespace Bitmex.Api
{
    public class BitmexClient
    {
        /// <summary>
        /// True only while the socket reports Open. Connect can also return after a failed or
        /// closed attempt, so this is how a caller tells whether it succeeded.
        /// </summary>
        public bool IsConnected => this.webSocket.State == WebSocketState.Open;

        /// <summary>
        /// Raised from the socket's message handler, once for each table message whose topic maps
        /// to a known data type.
        /// </summary>
        public event EventHandler<BitmexEventArgs> NewDataMessage;

        /// <summary>
        /// After a 429 reply this holds the server's Retry-After seconds plus one. MakeRequest
        /// copies it into every later REST result, and a timer sets it back to null once that many
        /// seconds pass.
        /// </summary>
        public int? RetryAfter { get; private set; }

        /// <summary>
        /// SetPositionMode turns OneWay into a null value, and ClosePosition sends the two strategy
        /// constants only for non-one-way accounts.
        /// </summary>
        public const string ONE_WAY_POSITION_MODE = "OneWay";
        public const string MULTI_WAY_POSITION_MODE = "MultiWay";

        public const string LONG_STRATEGY = "Long";
        public const string SHORT_STRATEGY = "Short";

        private readonly string baseRestUrl;
        private readonly int version;
        private readonly string baseRestEndpoint;
        private readonly string baseSocketEndpoint;
        private readonly string baseBitcoinChartsEndpoint;
        private readonly string baseUdfEndpoint;

        private readonly string apiKey;
        private readonly string apiSecret;

        private readonly HttpClient httpClient;
        private readonly WebSocket4Net.WebSocket webSocket;
        /// <summary>
        /// Blocks Connect until the socket raises Opened, Error or Closed. Each of those handlers
        /// sets it, so it releases on failure as well as on success.
        /// </summary>
        private readonly ManualResetEventSlim connectEvent;
        /// <summary>
        /// Pairs each sent command with its socket reply. It is built with a ten-second span and is
        /// fed by WebSocket_MessageReceived through CheckResponse.
        /// </summary>
        private readonly ResponseWaiter<BitmexCommand> responseWaiter;
        /// <summary>
        /// Unix seconds from X-RateLimit-Reset, plus one. While this is non-null, MakeRequest
        /// refuses every REST call without sending it.
        /// </summary>
        private int? rateLimitResetAfter;
        private readonly bool isReal;

        /// <summary>
        /// A null config falls back to the real one. Every endpoint is derived here once, so later
        /// edits to the config object do not reach the client. For version 1 the REST endpoint is
        /// BaseRestUrl followed by /api/v1/, and the chart and UDF endpoints sit under
        /// /api/bitcoincharts/ and /api/udf/ on the same base.
        /// </summary>
        public BitmexClient(BitmexConfig config)
        {
            if (config == null)
                config = BitmexConfig.Real;

            this.baseRestUrl = config.BaseRestUrl;
            this.version = config.Version;
            this.baseRestEndpoint = $"{config.BaseRestUrl}/api/v{version}/";
            this.baseSocketEndpoint = config.BaseSocketUrl;
            this.baseBitcoinChartsEndpoint = config.BaseRestUrl + "/api/bitcoincharts/";
            this.baseUdfEndpoint = config.BaseRestUrl + "/api/udf/";
            this.apiKey = config.ApiKey;
            this.apiSecret = config.ApiSecret;
            isReal = config.IsReal;

            this.httpClient = new HttpClient();
            // Only TLS 1.0, 1.1 and 1.2 are offered for the secure socket; the other arguments are
            // left empty or at their defaults.
            this.webSocket = new WebSocket4Net.WebSocket(this.baseSocketEndpoint, "", null, null, "", "", WebSocketVersion.None, null, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, 0);

            this.webSocket.Opened += this.WebSocket_Opened;
            this.webSocket.MessageReceived += this.WebSocket_MessageReceived;
            this.webSocket.Error += this.WebSocket_Error;
            this.webSocket.Closed += this.WebSocket_Closed;

            this.connectEvent = new ManualResetEventSlim();
            this.responseWaiter = new ResponseWaiter<BitmexCommand>(TimeSpan.FromSeconds(10));
        }

        public void Connect()
        {
            // Reset first, so that a Set left over from an earlier open, error or close cannot let
            // Wait return at once.
            this.connectEvent.Reset();
            // The socket session keeps the local address of its last connection and would bind
            // to it again; a reopen takes a fresh one.
            this.webSocket.LocalEndPoint = null;
            this.webSocket.Open();
            // Waits without a timeout until one of the three socket handlers sets the event.
            this.connectEvent.Wait();
        }

        public void Disconnect()
        {
            this.webSocket.Close();
        }

        /// <summary>
        /// Sends every given topic in one subscribe command and returns the reply that SendCommand
        /// matched to it.
        /// </summary>
        public BitmexCommandResult SubscribeTopic(CancellationToken token, params BitmexTopicArgumentContainer[] topics)
        {
            var command = new BitmexCommand
            {
                Type = BitmexCommandType.Subscribe,
                Arguments = topics
            };

            var response = this.SendCommand(command, token);
            return response;
        }

        public BitmexCommandResult UnsubscribeTopic(CancellationToken token, params BitmexTopicArgumentContainer[] topics)
        {
            var command = new BitmexCommand
            {
                Type = BitmexCommandType.Unsubscribe,
                Arguments = topics
            };

            var response = this.SendCommand(command, token);
            return response;
        }

        public BitmexResponse<BitmexInstrument[]> GetAllInstruments(CancellationToken token)
        {
            var endpoint = this.baseRestEndpoint + "instrument/activeAndIndices";
            return this.MakeRequest<BitmexInstrument[]>(HttpMethod.Get, endpoint, token);
        }

        public BitmexResponse<BitmexUDFSymbolInfo> GetUDFSymbolInfo(CancellationToken token)
        {
            var endpoint = this.baseUdfEndpoint + "symbol_info";
            return this.MakeRequest<BitmexUDFSymbolInfo>(HttpMethod.Get, endpoint, token);
        }

        public BitmexResponse<BitmexBarHistory> GetBarHistory(string symbol, long from, long to, BitmexBarHistoryResolution resolution, CancellationToken token)
        {
            // The from and to values, together with the resolution's enum-member string, go into
            // the UDF history query exactly as given.
            var endpoint = $"{this.baseUdfEndpoint}history?symbol={symbol}&from={from}&to={to}&resolution={resolution.GetEnumMember()}";
            return this.MakeRequest<BitmexBarHistory>(HttpMethod.Get, endpoint, token);
        }

        public BitmexResponse<BitmexHistoryTrade[]> GetTradesHistory(string symbol, DateTime from, DateTime to, int count, CancellationToken token)
        {
            // The o format writes round-trip ISO 8601 times. A Utc DateTime ends in Z and a Local
            // one carries an offset, so the DateTime kind decides the window the server sees.
            var endpoint = $"{this.baseRestEndpoint}trade?symbol={symbol}&startTime={from:o}&endTime={to:o}&count={count}";
            return this.MakeRequest<BitmexHistoryTrade[]>(HttpMethod.Get, endpoint, token);
        }

        public BitmexResponse<BitcoinChartsHistroryTrade[]> GetTradesHistory(string symbol, CancellationToken token)
        {
            // This overload reads the chart trade list, with the symbol placed in the path rather
            // than in a query.
            var endpoint = this.baseBitcoinChartsEndpoint + symbol + "/trades";
            return this.MakeRequest<BitcoinChartsHistroryTrade[]>(HttpMethod.Get, endpoint, token);
        }

        public BitmexResponse<BitmexFundingRate[]> GetFundingRatesHistory(string symbol, DateTime from, DateTime to, CancellationToken token)
        {
            // Always sends count=500, whatever the width of the window.
            var endpoint = $"{this.baseRestEndpoint}funding?symbol={symbol}&startTime={from:O}&endTime={to:O}&count=500";
            return this.MakeRequest<BitmexFundingRate[]>(HttpMethod.Get, endpoint, token);
        }

        /// <summary>
        /// Signs GET, /realtime and the expiry the same way MakeSignedRequest signs REST calls. It
        /// then sends the key, the expiry and the signature, in that order, as the command's three
        /// arguments.
        /// </summary>
        public BitmexCommandResult Authorize(CancellationToken token)
        {
            var expires = GetExpires();
            const string verb = "GET";
            const string path = "/realtime";

            var signatureString = $"{verb}{path}{expires}";
            var signatureBytes = EncryptData(Encoding.UTF8.GetBytes(this.apiSecret), Encoding.UTF8.GetBytes(signatureString));
            var signature = ByteArrayToString(signatureBytes);

            var command = new BitmexCommand
            {
                Type = BitmexCommandType.Authorize,
                Arguments = new IBitmexCommandArgumentContainer[]
                {
                    new GenericBitmexCommandArgumentContainer<string>(this.apiKey),
                    new GenericBitmexCommandArgumentContainer<long>(expires),
                    new GenericBitmexCommandArgumentContainer<string>(signature)
                }
            };

            var result = this.SendCommand(command, token);
            return result;
        }

        public BitmexResponse<BitmexUser> GetUser(CancellationToken token)
        {
            return this.MakeSignedRequest<BitmexUser>(HttpMethod.Get, "/user", null, token);
        }

        public BitmexResponse<BitmexUserMargin[]> GetUserMargin(CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["currency"] = "all"
            };

            return this.MakeSignedRequest<BitmexUserMargin[]>(HttpMethod.Get, "/user/margin", parameters, token);
        }

        public BitmexResponse<BitmexTradingSettings[]> GetTradingSettings(CancellationToken token)
        {
            return this.MakeSignedRequest<BitmexTradingSettings[]>(HttpMethod.Get, "/user/tradingSettings", null, token);
        }

        public BitmexResponse<BitmexOrder[]> GetOpenOrders(int start, int count, CancellationToken token)
        {
            // The filter value is a JSON object. Start and count use the invariant culture so the
            // query does not depend on the machine's culture.
            var parameters = new Dictionary<string, string>
            {
                ["filter"] = "{\"open\":true}",
                ["start"] = start.ToString(CultureInfo.InvariantCulture),
                ["count"] = count.ToString(CultureInfo.InvariantCulture)
            };

            return this.MakeSignedRequest<BitmexOrder[]>(HttpMethod.Get, "/order", parameters, token);
        }

        public BitmexResponse<BitmexOrder> PlaceOrder(IDictionary<string, string> parameters, CancellationToken token)
        {
            return this.MakeSignedRequest<BitmexOrder>(HttpMethod.Post, "/order", parameters, token);
        }

        public BitmexResponse<BitmexOrder> ModifyOrder(IDictionary<string, string> parameters, CancellationToken token)
        {
            return this.MakeSignedRequest<BitmexOrder>(HttpMethod.Put, "/order", parameters, token);
        }

        public BitmexResponse<BitmexOrder[]> CancelOrder(string orderId, CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["orderID"] = orderId, 
            };

            return this.MakeSignedRequest<BitmexOrder[]>(HttpMethod.Delete, "/order", parameters, token);
        }

        public BitmexResponse<BitmexPosition[]> GetPositions(int start, int count, CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["start"] = start.ToString(CultureInfo.InvariantCulture),
                ["count"] = count.ToString(CultureInfo.InvariantCulture)
            };

            return this.MakeSignedRequest<BitmexPosition[]>(HttpMethod.Get, "/position", parameters, token);
        }

        /// <summary>
        /// Builds a place-order request carrying the Close execution instruction, and sets no
        /// quantity here. The request object itself serves as the parameter dictionary for signing
        /// and the body.
        /// </summary>
        public BitmexResponse<BitmexOrder> ClosePosition(string symbol, bool isBuy, bool isOneWay, string requestText, CancellationToken token)
        {
            var request = BitmexRequest.CreatePlaceOrder();
            request.Text = requestText;
            request.Symbol = symbol;
            request.ExecutionInstructions = new[] { "Close" };

            // Strategy is sent only when the account is not one-way; isBuy picks Long and
            // otherwise Short.
            if (!isOneWay)
                request.Strategy = isBuy ? LONG_STRATEGY : SHORT_STRATEGY;

            return this.MakeSignedRequest<BitmexOrder>(HttpMethod.Post, "/order", request, token);
        }

        public BitmexResponse<BitmexPosition> SetLeverage(string symbol, double leverage, CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["symbol"] = symbol,
                ["leverage"] = leverage.ToString(CultureInfo.InvariantCulture)
            };

            var response = this.MakeSignedRequest<BitmexPosition>(HttpMethod.Post, "/position/leverage", parameters, token);
            return response;
        }

        public BitmexResponse<BitmexPositionModeUpdate> SetPositionMode(long accountId, string positionMode, CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["positionMode"] = positionMode == ONE_WAY_POSITION_MODE ? null : positionMode,
                ["targetAccountId"] = accountId.ToString()
            };

            var response = this.MakeSignedRequest<BitmexPositionModeUpdate>(HttpMethod.Post, "/user/positionMode", parameters, token);
            return response;
        }

        public BitmexResponse<BitmexPosition> SetRiskLimit(string symbol, long riskLimit, CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["symbol"] = symbol,
                ["riskLimit"] = riskLimit.ToString()
            };

            var response = this.MakeSignedRequest<BitmexPosition>(HttpMethod.Post, "/position/riskLimit", parameters, token);
            return response;
        }

        /// <summary>
        /// Gets all wallet transaction, including funding.
        ///
        /// Use currency = 'all' to get transactions in all currencies and funding info
        /// </summary>
        /// <param name="token">Cancelation</param>
        public BitmexResponse<BitmexWalletTransaction[]> GetTransactionHistory(CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["currency"] = "all"
            };

            var response = this.MakeSignedRequest<BitmexWalletTransaction[]>(HttpMethod.Get, "/user/walletHistory", parameters, token);
            return response;
        }

        /// <summary>
        /// Gets a history of trade executions.
        /// </summary>
        /// <param name="symbol">Possible null. Instrument type</param>
        /// <param name="startTime">Start date</param>
        /// <param name="endTime">End date</param>
        /// <param name="token">Cancelation</param>
        public BitmexResponse<BitmexExecution[]> GetTradesHistory(string symbol, DateTime startTime, DateTime endTime, CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["startTime"] = startTime.ToString("o", CultureInfo.InvariantCulture),
                ["endTime"] = endTime.ToString("o", CultureInfo.InvariantCulture)
            };

            // A null or empty symbol leaves the symbol filter out of the query entirely.
            if (!string.IsNullOrEmpty(symbol))
                parameters.Add("symbol", symbol);

            var response = this.MakeSignedRequest<BitmexExecution[]>(HttpMethod.Get, "/execution/tradeHistory", parameters, token);
            return response;
        }

        public BitmexResponse<BitmexOrder[]> GetOrdersHistory(string symbol, DateTime startTime, DateTime endTime, CancellationToken token)
        {
            var parameters = new Dictionary<string, string>
            {
                ["startTime"] = startTime.ToString("o", CultureInfo.InvariantCulture),
                ["endTime"] = endTime.ToString("o", CultureInfo.InvariantCulture)
            };

            if (!string.IsNullOrEmpty(symbol))
                parameters.Add("symbol", symbol);

            var response = this.MakeSignedRequest<BitmexOrder[]>(HttpMethod.Get, "/order", parameters, token);
            return response;
        }

        /// <summary>
        /// Gets api information.
        /// </summary>
        /// <param name="token">Cancel token</param>
        public BitmexResponse<BitmexApiInfo> GetApiInfo(CancellationToken token)
        {
            // Requests the bare versioned root endpoint itself, without a signature.
            return this.MakeRequest<BitmexApiInfo>(HttpMethod.Get, this.baseRestEndpoint, token);
        }

        /// <summary>
        /// Wraps an unsigned request in a message with no added headers or body.
        /// </summary>
        private BitmexResponse<TResult> MakeRequest<TResult>(HttpMethod method, string endpoint, CancellationToken token)
        {
            var httpMessage = new HttpRequestMessage(method, endpoint);
            return this.MakeRequest<TResult>(httpMessage, token);
        }

        private BitmexResponse<TResult> MakeRequest<TResult>(HttpRequestMessage httpMessage, CancellationToken token)
        {
            // RetryAfter is copied first, so that even a blocked, cancelled or failed call reports
            // the current wait.
            var result = new BitmexResponse<TResult> { RetryAfter = RetryAfter };
            
            try
            {
                // Only a parsed X-RateLimit-Reset arms this block. A 429 carrying Retry-After
                // alone reports the wait but still lets the next call through.
                if (rateLimitResetAfter != null)
                {
                    result.Error = $"You have reached rate limits. All requests are forbidden until {DateTimeOffset.FromUnixTimeSeconds(rateLimitResetAfter.Value)}";
                    return result;
                }
                
                // Blocks on the task. A failure arrives wrapped in an AggregateException, which is
                // why the catch prefers the inner exception's message.
                var response = httpClient.SendAsync(httpMessage, token).Result;
                // If cancellation was requested by the time the send returns, the result comes
                // back with neither Result nor Error set.
                if (token.IsCancellationRequested)
                    return result;
                
                // Only text/plain and application/json bodies are read and parsed; any other type
                // goes to the else branch.
                var responseContent = response.Content.Headers.ContentType.MediaType;
                if (responseContent == "text/plain" || responseContent == "application/json")
                {
                    var jsonvalue = response.Content.ReadAsStringAsync(token).Result;

                    if (response.IsSuccessStatusCode)
                    {
                        result.Result = JsonConvert.DeserializeObject<TResult>(jsonvalue);
                    }
                    else
                    {
                        // A failure body is read as an error container, and its ErrorText becomes
                        // the result's Error while Result stays at its default.
                        var errorString = JsonConvert.DeserializeObject<BitmexErrorContainer>(jsonvalue);
                        result.Error = errorString.ErrorText;
                        if (response.StatusCode == System.Net.HttpStatusCode.TooManyRequests)
                        {
                            IEnumerable<string> values;
                            if (response.Headers.TryGetValues("Retry-After", out values))
                            {
                                var retryAfterValue = values.FirstOrDefault();
                                if (retryAfterValue != null && int.TryParse(retryAfterValue, out int retryAfter))
                                {
                                    // For a Retry-After of 5 this stores 6, and the timer below
                                    // clears both limits after those same 6 seconds.
                                    this.RetryAfter = retryAfter + 1;
                                    result.RetryAfter = RetryAfter;
                                    
                                    // https://www.bitmex.com/api/explorer/#!/User/User_getMargin
                                    // X-RateLimit-Reset - Property type is number (long).
                                    // The UNIX time at which the limit resets.
                                    if (response.Headers.TryGetValues("X-RateLimit-Reset", out values))
                                    {
                                        retryAfterValue = values.FirstOrDefault();
                                        if (retryAfterValue != null && int.TryParse(retryAfterValue, out int rateLimitResetAfter))
                                        {
                                            // Stores the reset time plus one and exposes it as
                                            // RateLimitReset. From this point MakeRequest refuses
                                            // calls until the timer clears the field.
                                            this.rateLimitResetAfter = rateLimitResetAfter + 1;
                                            result.RateLimitReset = this.rateLimitResetAfter;
                                        }
                                    }
                                    
                                    // Both limits clear after RetryAfter seconds, even if the
                                    // reset time is later. The delay does not depend on the
                                    // request's token.
                                    Task.Delay(TimeSpan.FromSeconds(RetryAfter.Value)).ContinueWith(t =>
                                    {
                                        this.RetryAfter = null;
                                        this.rateLimitResetAfter = null;
                                    });
                                    
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Any other content type becomes an error text that embeds the request, the
                    // response and the body, which is read synchronously.
                    result.Error = $"Unsupported content type. Request: {httpMessage}. Response: {response}. Content: {response.Content.ReadAsStringAsync(token).Result}";
                }
            }
            catch (Exception ex)
            {
                // No exception leaves this method, so callers check Error instead of catching.
                result.Error = ex.InnerException?.Message ?? ex.Message;
            }

            return result;
        }

        /// <summary>
        /// Signs and sends an authenticated call. The signed text is the method name, the versioned
        /// path with any query, the expiry, and the body. For a POST to /position/leverage at
        /// version 1 it reads POST/api/v1/position/leverage, followed by the expiry seconds and
        /// then the form body. For a GET the parameters move into the query and the body is empty.
        /// </summary>
        private BitmexResponse<TResult> MakeSignedRequest<TResult>(HttpMethod method, string endpoint, IDictionary<string, string> param, CancellationToken token)
        {
            var result = new BitmexResponse<TResult>();

            try
            {
                // One parameter string serves as the query for GET and as the form body otherwise,
                // so the signed text matches the bytes actually sent.
                var paramData = param.BuildUriString();

                // An empty parameter string adds no question mark, which keeps the signed path
                // equal to the requested one.
                var endpointWithQuery = $"/api/v{version}{endpoint}" +
                                        ((method == HttpMethod.Get && paramData != "") ? "?" + paramData : "");
                var body = (method != HttpMethod.Get) ? paramData : "";
                // The expiry is five minutes ahead. The same string goes into both the signature
                // and the api-expires header.
                var expires = GetExpires().ToString();

                var signatureString = $"{method}{endpointWithQuery}{expires}{body}";
                var signatureBytes = EncryptData(Encoding.UTF8.GetBytes(this.apiSecret), Encoding.UTF8.GetBytes(signatureString));
                var signature = ByteArrayToString(signatureBytes);

                var httpMessage = new HttpRequestMessage(method, this.baseRestUrl + endpointWithQuery);
                httpMessage.Headers.Add("api-expires", expires);
                httpMessage.Headers.Add("api-key", this.apiKey);
                httpMessage.Headers.Add("api-signature", signature);
                httpMessage.Headers.Add("Accept", "application/json");
                if (this.isReal)
                    httpMessage.Headers.Add("Referer", "https://www.bitmex.com/api/explorer/");
                httpMessage.Headers.Add("Connection", "keep-alive");
                // Non-GET calls that have parameters carry them as a UTF-8 form body;
                // CancelOrder's DELETE sends orderID this way.
                if (!string.IsNullOrEmpty(body))
                    httpMessage.Content = new StringContent(body, Encoding.UTF8, "application/x-www-form-urlencoded");

                // The result from MakeRequest replaces the local one, so the rate-limit fields
                // come from there.
                result = this.MakeRequest<TResult>(httpMessage, token);
            }
            catch (Exception ex)
            {
                // Catches failures that occur while building or signing the message, before
                // anything is sent.
                result.Error = ex.InnerException?.Message ?? ex.Message;
            }

            return result;
        }

        /// <summary>
        /// Serializes the command and passes the send to WaitResponseAfter as an action, with the
        /// command alongside it. Replies reach the waiter through CheckResponse in
        /// WebSocket_MessageReceived.
        /// </summary>
        private BitmexCommandResult SendCommand(BitmexCommand command, CancellationToken token)
        {
            string json = JsonConvert.SerializeObject(command);
            this.DebugLog(">>>>>>>>>> " + json);

            this.responseWaiter.WaitResponseAfter(() =>
            {
                this.webSocket.Send(json);
            }, command, out var response, token);

            // The as cast yields null whenever the waiter's response is not a BitmexCommandResult,
            // so callers may receive null.
            var result = response as BitmexCommandResult;
            return result;
        }

        private void OnNewDataMessage(BitmexDataMessage message)
        {
            this.NewDataMessage?.Invoke(this, new BitmexEventArgs
            {
                DataMessage = message
            });
        }

        #region Static methods

        /// <summary>
        /// Writes each byte as two lowercase hex digits: 0x0A becomes 0a, and a 32-byte HMAC
        /// becomes 64 characters.
        /// </summary>
        private static string ByteArrayToString(byte[] array)
        {
            StringBuilder hex = new StringBuilder(array.Length * 2);
            foreach (byte b in array)
            {
                hex.AppendFormat("{0:x2}", b);
            }

            return hex.ToString();
        }

        /// <summary>
        /// Unix seconds five minutes past the local UTC clock, so signatures depend on that clock.
        /// </summary>
        private static long GetExpires()
        {
            return DateTimeOffset.UtcNow.AddMinutes(5).ToUnixTimeSeconds();
        }

        /// <summary>
        /// Computes an HMAC-SHA256 keyed by the secret's UTF-8 bytes; nothing is encrypted, and the
        /// hasher is disposed after its single use.
        /// </summary>
        private static byte[] EncryptData(byte[] keyByte, byte[] messageBytes)
        {
            using var hmacsha256 = new HMACSHA256(keyByte);
            return hmacsha256.ComputeHash(messageBytes);
        }
        #endregion

        #region Socket event handlers

        private void WebSocket_Opened(object sender, EventArgs e)
        {
            this.DebugLog("Socket opened");
            this.connectEvent.Set();
        }

        private void WebSocket_MessageReceived(object sender, MessageReceivedEventArgs e)
        {
            this.DebugLog("<<<<<<<<<< " + e.Message);

            try
            {
                var json = JObject.Parse(e.Message);

                // Command replies carry request or meta and go to the waiter. They are checked
                // before table, so the data path never sees them.
                if (json.ContainsKey("request") || json.ContainsKey("meta"))
                {
                    var response = json.ToObject<BitmexCommandResult>();
                    this.responseWaiter.CheckResponse(response);
                    return;
                }

                if (json.ContainsKey("table"))
                {
                    var topicName = json["table"].ToObject<BitmexTopicType>();

                    // Known tables map to a typed message. Any other topic yields null, and that
                    // message is dropped without an event.
                    BitmexDataMessage message = topicName switch
                    {
                        BitmexTopicType.Instrument => json.ToObject<BitmexDataMessage<BitmexInstrument>>(),
                        BitmexTopicType.Quote => json.ToObject<BitmexDataMessage<BitmexQuote>>(),
                        BitmexTopicType.FullLevel2OrderBook => json.ToObject<BitmexDataMessage<BitmexLevel2Item>>(),
                        BitmexTopicType.LiveTrades => json.ToObject<BitmexDataMessage<BitmexLiveTrade>>(),
                        BitmexTopicType.Order => json.ToObject<BitmexDataMessage<BitmexOrder>>(),
                        BitmexTopicType.Execution => json.ToObject<BitmexDataMessage<BitmexExecution>>(),
                        BitmexTopicType.Position => json.ToObject<BitmexDataMessage<BitmexPosition>>(),
                        BitmexTopicType.Margin => json.ToObject<BitmexDataMessage<BitmexUserMargin>>(),
                        _ => null
                    };

                    if (message != null) 
                        this.OnNewDataMessage(message);
                }
            }
            catch (Exception ex)
            {
                // Parse and conversion failures are swallowed here, so a bad frame never escapes
                // the handler.
                this.DebugLog(ex.GetMessageRecursive());
            }
        }

        private void WebSocket_Error(object sender, SuperSocket.ClientEngine.ErrorEventArgs e)
        {
            this.DebugLog("Socket error: " + e.Exception.GetMessageRecursive());
            // Setting the event releases a waiting Connect even though the socket did not open.
            this.connectEvent.Set();
        }

        private void WebSocket_Closed(object sender, EventArgs e)
        {
            this.DebugLog("Socket closed");
            // A close also releases Connect, which then returns with IsConnected false.
            this.connectEvent.Set();
        }

        #endregion

        private void DebugLog(string text)
        {
        }
    }
}
