// The connections the entry vendor creates (HuobiApiConnection, HuobiApifConnection, HuobiApisConnection,
// HuobiApiiConnection and their HuobiTrading* forms) were absent; written from their callers: one connection per
// market, the market's public REST routes (the exchange's documented API) and its market WebSocket. The trading form
// signs private REST requests with the part's HuobiGlobalSigner and HuobiGlobalParametersCollection.
using System.IO.Compression;
using System.Net.Http;
using System.Net.WebSockets;
using System.Text;
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.Connection;
using HuobiGlobalVendor;
using HuobiGlobalVendor.SignGeneration;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace HuobiGlobalFullVendor
{
    /// <summary>An answer of the exchange with status "error" (or an HTTP error).</summary>
    internal sealed class HuobiApiException : Exception
    {
        public HuobiApiException(string message) : base(message) { }
    }

    internal abstract class HuobiConnectionBase : IDisposable
    {
        protected readonly HttpClient http = new() { Timeout = TimeSpan.FromSeconds(30) };

        protected HuobiConnectionBase(HuobiConnectionSettings endpoint) => Endpoint = endpoint;

        public HuobiConnectionSettings Endpoint { get; }

        /// <summary>The kind of market the connection serves (the part's symbol kinds).</summary>
        public abstract HuobiSymbolType Market { get; }

        /// <summary>The REST route of the market's instruments.</summary>
        public abstract string SymbolsPath { get; }

        /// <summary>The REST route of the market's candles.</summary>
        public abstract string KlinePath { get; }

        /// <summary>The query name of the instrument in the candle request.</summary>
        public virtual string KlineSymbolParameter => "contract_code";

        /// <summary>
        /// The derivative markets' private routes. A market whose routes the part's derivative REST clients name (through
        /// their hidden accessors) takes those; the futures market, whose routes no part client names, and the
        /// coin-margined swaps' accounts and positions (which their client doesn't name) keep the market's route
        /// prefix and the route's name (the futures' histories too).
        /// </summary>
        public virtual string PrivatePathPrefix => null;
        public virtual string AccountInfoPath => PrivatePathPrefix + "account_info";
        public virtual string PositionInfoPath => PrivatePathPrefix + "position_info";
        public virtual string OpenOrdersPath => PrivatePathPrefix + "openorders";
        public virtual string PlaceOrderPath => PrivatePathPrefix + "order";
        public virtual string CancelOrderPath => PrivatePathPrefix + "cancel";
        /// <summary>The order-history and fills routes: the swaps' as their part clients name them, the futures' by the prefix.</summary>
        public virtual string HistoryOrdersPath => null;
        public virtual string FillsPath => null;

        /// <summary>The body name of the instrument in a derivative cancel or open-orders request (the part's contract code field).</summary>
        public virtual string OrderKeyParameter => global::a.az.낭냴();

        public HuobiMarketStream Stream { get; private set; }

        public JToken Get(string path, IEnumerable<KeyValuePair<string, string>> query, CancellationToken token)
        {
            var url = new Uri(new Uri(Endpoint.RestEndpoint), path);
            var text = query == null ? url.ToString() : url + "?" + string.Join("&", query.Select(p => Uri.EscapeDataString(p.Key) + "=" + Uri.EscapeDataString(p.Value)));
            using var response = http.GetAsync(text, token).GetAwaiter().GetResult();
            return Read(response, token);
        }

        protected static JToken Read(HttpResponseMessage response, CancellationToken token)
        {
            var body = response.Content.ReadAsStringAsync(token).GetAwaiter().GetResult();
            JToken json;
            try
            {
                json = JToken.Parse(body);
            }
            catch (JsonException)
            {
                throw new HuobiApiException($"{(int)response.StatusCode} {response.ReasonPhrase}");
            }

            var envelope = json.ToObject<HuobiGlobalAPI>();
            if (envelope?.Status == "error" || !response.IsSuccessStatusCode)
                throw new HuobiApiException(envelope?.ErrorMessage ?? (string)json["err_msg"] ?? $"{(int)response.StatusCode} {response.ReasonPhrase}");

            return json;
        }

        /// <summary>
        /// A signed request: the key, method, version and time join the query, the part's signer signs method, host,
        /// path and the sorted query with the secret, and the signature is added last.
        /// </summary>
        public JToken SendSigned(HttpMethod method, string path, HuobiGlobalParametersCollection query, object body, CancellationToken token)
        {
            var parameters = new HuobiGlobalParametersCollection(query)
                .AddParam("AccessKeyId", Endpoint.ApiKey)
                .AddParam("SignatureMethod", "HmacSHA256")
                .AddParam("SignatureVersion", "2")
                .AddParam("Timestamp", Core.Instance.TimeUtils.DateTimeUtcNow.ToString("yyyy-MM-ddTHH:mm:ss"));
            var url = new Uri(new Uri(Endpoint.RestEndpoint), path);
            var signed = parameters.BuildParams();
            var signature = HuobiGlobalSigner.CreateSignature(Endpoint.SecretKey, method.Method, url.Authority, url.AbsolutePath, signed);

            using var request = new HttpRequestMessage(method, url + "?" + signed + "&Signature=" + Uri.EscapeDataString(signature));
            if (method == HttpMethod.Post)
                request.Content = new StringContent(body == null ? "{}" : JsonConvert.SerializeObject(body, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore }), Encoding.UTF8, "application/json");
            using var response = http.SendAsync(request, token).GetAwaiter().GetResult();
            return Read(response, token);
        }

        public void OpenStream(CancellationToken token)
        {
            Stream?.Dispose();
            Stream = new HuobiMarketStream(Endpoint.MarketDataWss);
            Stream.Connect(token);
        }

        public void CloseStream()
        {
            Stream?.Dispose();
            Stream = null;
        }

        public virtual void Dispose()
        {
            CloseStream();
            http.Dispose();
        }
    }

    internal class HuobiApiConnection : HuobiConnectionBase
    {
        public HuobiApiConnection(HuobiConnectionSettings endpoint) : base(endpoint) { }
        public override HuobiSymbolType Market => HuobiSymbolType.Spot;
        public override string SymbolsPath => "v1/common/symbols";
        public override string KlinePath => "market/history/kline";
        public override string KlineSymbolParameter => "symbol";
    }

    internal class HuobiApifConnection : HuobiConnectionBase
    {
        public HuobiApifConnection(HuobiConnectionSettings endpoint) : base(endpoint) { }
        public override HuobiSymbolType Market => HuobiSymbolType.Futures;
        public override string SymbolsPath => "api/v1/contract_contract_info";
        public override string KlinePath => "market/history/kline";
        public override string KlineSymbolParameter => "symbol";
        public override string PrivatePathPrefix => "api/v1/contract_";
        /// <summary>Futures orders are cancelled and listed by the coin ("BTC").</summary>
        public override string OrderKeyParameter => "symbol";
        public override string HistoryOrdersPath => PrivatePathPrefix + "hisorders";
        public override string FillsPath => PrivatePathPrefix + "matchresults";
    }

    internal class HuobiApisConnection : HuobiConnectionBase
    {
        public HuobiApisConnection(HuobiConnectionSettings endpoint) : base(endpoint) { }
        public override HuobiSymbolType Market => HuobiSymbolType.UsdtSwap;
        public override string SymbolsPath => "linear-swap-api/v1/swap_contract_info";
        public override string KlinePath => "linear-swap-ex/market/history/kline";
        /// <summary>The part's margin-mode derivative client's routes (its isolated ones).</summary>
        public override string AccountInfoPath => global::a.az.낭낟();
        public override string PositionInfoPath => global::a.az.낭냘();
        public override string OpenOrdersPath => global::a.az.낭낚();
        public override string PlaceOrderPath => global::a.az.낭낲();
        public override string CancelOrderPath => global::a.az.낭낢();
        public override string HistoryOrdersPath => global::a.az.낭냪();
        public override string FillsPath => global::a.az.낭냚();
    }

    internal class HuobiApiiConnection : HuobiConnectionBase
    {
        public HuobiApiiConnection(HuobiConnectionSettings endpoint) : base(endpoint) { }
        public override HuobiSymbolType Market => HuobiSymbolType.Swap;
        public override string SymbolsPath => "swap-api/v1/swap_contract_info";
        public override string KlinePath => "swap-ex/market/history/kline";
        public override string PrivatePathPrefix => "swap-api/v1/swap_";
        /// <summary>The part's single-margin derivative client's routes (it names no account or position route).</summary>
        public override string OpenOrdersPath => global::a.az.낭넉();
        public override string PlaceOrderPath => global::a.az.낭낝();
        public override string CancelOrderPath => global::a.az.낭낹();
        public override string HistoryOrdersPath => global::a.az.낭냥();
        public override string FillsPath => global::a.az.낭낼();
    }

    /// <summary>The spot connection with the keys: signed private REST requests (the base's SendSigned).</summary>
    internal class HuobiTradingApiConnection : HuobiApiConnection
    {
        public HuobiTradingApiConnection(HuobiConnectionSettings endpoint) : base(endpoint) { }
    }

    /// <summary>The derivative connections with the keys: signed private routes of the market (the base's SendSigned).</summary>
    internal class HuobiTradingApifConnection : HuobiApifConnection
    {
        public HuobiTradingApifConnection(HuobiConnectionSettings endpoint) : base(endpoint) { }
    }

    internal class HuobiTradingApisConnection : HuobiApisConnection
    {
        public HuobiTradingApisConnection(HuobiConnectionSettings endpoint) : base(endpoint) { }
    }

    internal class HuobiTradingApiiConnection : HuobiApiiConnection
    {
        public HuobiTradingApiiConnection(HuobiConnectionSettings endpoint) : base(endpoint) { }
    }

    /// <summary>
    /// The WebSocket plumbing the market and private streams share: the socket, the serialized sends, the receive loop
    /// (frames assembled, gzip or UTF-8 decoded, a handler's exception logged) and the close.
    /// </summary>
    internal abstract class HuobiStreamBase : IDisposable
    {
        protected readonly Uri uri;
        private readonly ClientWebSocket socket = new();
        private readonly CancellationTokenSource stop = new();
        private readonly SemaphoreSlim sendLock = new(1, 1);

        protected HuobiStreamBase(Uri uri) => this.uri = uri;

        public event Action<string, JToken> Data;

        public bool IsOpen => socket.State == WebSocketState.Open;

        /// <summary>Connects the socket and starts the receive loop.</summary>
        protected void Open(CancellationToken token)
        {
            socket.ConnectAsync(uri, token).GetAwaiter().GetResult();
            _ = Task.Run(ReceiveLoop);
        }

        protected void RaiseData(string channel, JToken data) => Data?.Invoke(channel, data);

        protected abstract void OnMessage(string text);

        protected void Send(string text)
        {
            sendLock.Wait();
            try
            {
                socket.SendAsync(Encoding.UTF8.GetBytes(text), WebSocketMessageType.Text, true, stop.Token).GetAwaiter().GetResult();
            }
            finally
            {
                sendLock.Release();
            }
        }

        private async Task ReceiveLoop()
        {
            var buffer = new byte[64 * 1024];
            var message = new MemoryStream();
            try
            {
                while (socket.State == WebSocketState.Open && !stop.IsCancellationRequested)
                {
                    var result = await socket.ReceiveAsync(buffer, stop.Token);
                    if (result.MessageType == WebSocketMessageType.Close)
                        break;
                    message.Write(buffer, 0, result.Count);
                    if (!result.EndOfMessage)
                        continue;
                    var bytes = message.ToArray();
                    message.SetLength(0);
                    try
                    {
                        OnMessage(Decode(bytes));
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }
            }
            catch
            {
                // the connection ended
            }
        }

        private static string Decode(byte[] bytes)
        {
            if (bytes.Length > 2 && bytes[0] == 0x1f && bytes[1] == 0x8b)
            {
                using var gzip = new GZipStream(new MemoryStream(bytes), CompressionMode.Decompress);
                using var reader = new StreamReader(gzip, Encoding.UTF8);
                return reader.ReadToEnd();
            }

            return Encoding.UTF8.GetString(bytes);
        }

        public void Dispose()
        {
            stop.Cancel();
            try
            {
                if (socket.State == WebSocketState.Open)
                    socket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None).Wait(1000);
            }
            catch
            {
                // already gone
            }
            socket.Dispose();
        }
    }

    /// <summary>
    /// The market WebSocket: frames are JSON, gzip-compressed by the exchange; {"ping":n} is answered {"pong":n};
    /// a subscription ({"sub":topic,"id":id}) waits for its reply (the part's HuobiGlobalSubscribeResponseWaiter);
    /// pushes carry the topic in "ch" and the data in "tick".
    /// </summary>
    internal sealed class HuobiMarketStream : HuobiStreamBase
    {
        private readonly Dictionary<long, HuobiGlobalSubscribeResponseWaiter> waiters = new();
        private long lastId;

        public HuobiMarketStream(Uri uri) : base(uri) { }

        public void Connect(CancellationToken token) => Open(token);

        public void Subscribe(string topic, CancellationToken token) => Request("sub", topic, token);

        public void Unsubscribe(string topic, CancellationToken token) => Request("unsub", topic, token);

        private void Request(string operation, string topic, CancellationToken token)
        {
            var id = Interlocked.Increment(ref lastId);
            var waiter = new HuobiGlobalSubscribeResponseWaiter(id);
            lock (waiters)
                waiters[id] = waiter;
            try
            {
                Send(new JObject { [operation] = topic, ["id"] = id.ToString() }.ToString(Formatting.None));
                if (!waiter.WaitForResponse(TimeSpan.FromSeconds(10), token))
                    throw new HuobiApiException($"No answer to {operation} {topic}");
                if (waiter.Response.Status != "ok")
                    throw new HuobiApiException(waiter.Response.ErrorMessage ?? waiter.Response.ErrorCode);
            }
            finally
            {
                lock (waiters)
                    waiters.Remove(id);
            }
        }

        protected override void OnMessage(string text)
        {
            var json = JObject.Parse(text);
            if (json["ping"] != null)
            {
                Send(new JObject { ["pong"] = json["ping"] }.ToString(Formatting.None));
                return;
            }

            if (json["ch"] != null && json["tick"] != null)
            {
                RaiseData((string)json["ch"], json["tick"]);
                return;
            }

            if (long.TryParse((string)json["id"], out var id))
            {
                HuobiGlobalSubscribeResponseWaiter waiter;
                lock (waiters)
                    waiters.TryGetValue(id, out waiter);
                if (waiter != null)
                {
                    waiter.Response = json.ToObject<HuobiGlobalAPI>();
                    waiter.isFinish = true;
                }
            }
        }
    }
}
