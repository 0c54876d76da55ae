// Stand-in for the LMAX .NET API (Com.Lmax.Api.ISession and its implementation Com.Lmax.Api.Internal.Session): the
// logged-in session. Requests are JSON posts to the server; Start runs the event loop on the calling thread (a long
// poll of the server's event queue) until Stop, raising the session's events; callbacks run on the calling thread.
using System.Text.Json;
using System.Text.Json.Nodes;
using Com.Lmax.Api.Account;
using Com.Lmax.Api.MarketData;
using Com.Lmax.Api.Order;
using Com.Lmax.Api.OrderBook;
using Com.Lmax.Api.Position;
using Com.Lmax.Api.Reject;

namespace Com.Lmax.Api
{
    public interface ISession
    {
        AccountDetails AccountDetails { get; }
        bool IsRunning { get; }
        void Start();
        void Stop();
    }
}

namespace Com.Lmax.Api.Internal
{
    public delegate void OnHistoricMarketDataEvent(string instructionId, List<Uri> uris);
    public delegate void OnOrderBookEvent(OrderBookEvent orderBookEvent);
    public delegate void OnOrderBookStatusEvent(OrderBookStatusEvent orderBookStatusEvent);
    public delegate void OnAccountStateEvent(AccountStateEvent accountStateEvent);
    public delegate void OnOrderEvent(Order.Order order);
    public delegate void OnExecutionEvent(Execution execution);
    public delegate void OnPositionEvent(PositionEvent positionEvent);
    public delegate void OnRejectionEvent(InstructionRejectedEvent rejection);
    public delegate void OnSessionDisconnected();

    /// <summary>A subscription: its kind and, for an order book, the instrument.</summary>
    public abstract class SubscriptionRequest
    {
        protected SubscriptionRequest(string kind, long instrumentId)
        {
            Kind = kind;
            InstrumentId = instrumentId;
        }

        internal string Kind { get; }
        internal long InstrumentId { get; }
    }

    /// <summary>A request the server refused: its message and description.</summary>
    public class RejectedException : Exception
    {
        public RejectedException(FailureResponse failure) : base(failure.Message) => Failure = failure;
        public FailureResponse Failure { get; }
    }

    /// <summary>JSON over HTTP to the server; the session id goes in a header.</summary>
    public class HttpTransport
    {
        internal static readonly JsonSerializerOptions Json = new(JsonSerializerDefaults.Web)
        {
            Converters = { new System.Text.Json.Serialization.JsonStringEnumConverter() },
        };

        private readonly HttpClient http = new() { Timeout = TimeSpan.FromSeconds(30) };

        public HttpTransport(Uri baseUri) => BaseUri = baseUri;

        public Uri BaseUri { get; }
        public string SessionId { get; set; }

        public JsonNode Post(string path, JsonNode body)
        {
            using var request = new HttpRequestMessage(HttpMethod.Post, new Uri(BaseUri, path))
            {
                Content = new StringContent(body?.ToJsonString() ?? "{}", System.Text.Encoding.UTF8, "application/json"),
            };
            return Send(request);
        }

        public Stream Get(Uri uri)
        {
            using var request = new HttpRequestMessage(HttpMethod.Get, uri);
            AddSession(request);
            var response = http.Send(request);
            if (!response.IsSuccessStatusCode)
                throw Rejection(response);
            return response.Content.ReadAsStream();
        }

        private JsonNode Send(HttpRequestMessage request)
        {
            AddSession(request);
            using var response = http.Send(request);
            if (!response.IsSuccessStatusCode)
                throw Rejection(response);
            string text = response.Content.ReadAsStringAsync().GetAwaiter().GetResult();
            return string.IsNullOrEmpty(text) ? null : JsonNode.Parse(text);
        }

        private void AddSession(HttpRequestMessage request)
        {
            if (SessionId != null)
                request.Headers.Add("X-Session", SessionId);
        }

        private static Exception Rejection(HttpResponseMessage response)
        {
            string text = response.Content.ReadAsStringAsync().GetAwaiter().GetResult();
            JsonNode node = null;
            try { node = string.IsNullOrEmpty(text) ? null : JsonNode.Parse(text); } catch (JsonException) { }
            if (node?["message"] == null)
                return new HttpRequestException($"{(int)response.StatusCode} {response.ReasonPhrase}", null, response.StatusCode);
            return new RejectedException(new FailureResponse(false, (string)node["message"], (string)node["description"], null));
        }
    }

    public class Session : ISession
    {
        private readonly HttpTransport transport;
        private volatile bool stopRequested;

        internal Session(HttpTransport transport, AccountDetails accountDetails)
        {
            this.transport = transport;
            AccountDetails = accountDetails;
        }

        public AccountDetails AccountDetails { get; }
        public bool IsRunning { get; private set; }

        public event OnHistoricMarketDataEvent HistoricMarketDataReceived;
        public event OnOrderBookEvent MarketDataChanged;
        public event OnOrderBookStatusEvent OrderBookStatusChanged;
        public event OnAccountStateEvent AccountStateUpdated;
        public event OnOrderEvent OrderChanged;
        public event OnExecutionEvent OrderExecuted;
        public event OnPositionEvent PositionChanged;
        public event OnRejectionEvent InstructionRejected;
        public event OnSessionDisconnected EventStreamSessionDisconnected;

        /// <summary>Runs the event loop until Stop or until the server can't be read.</summary>
        public void Start()
        {
            stopRequested = false;
            IsRunning = true;
            try
            {
                while (!stopRequested)
                {
                    JsonNode events;
                    try
                    {
                        events = transport.Post("secure/events", new JsonObject());
                    }
                    catch (Exception)
                    {
                        if (!stopRequested)
                            EventStreamSessionDisconnected?.Invoke();
                        return;
                    }

                    foreach (JsonNode item in events?.AsArray() ?? new JsonArray())
                    {
                        if (stopRequested)
                            break;
                        Dispatch((string)item["type"], item["data"]);
                    }
                }
            }
            finally
            {
                IsRunning = false;
            }
        }

        public void Stop() => stopRequested = true;

        private void Dispatch(string type, JsonNode data)
        {
            var json = HttpTransport.Json;
            switch (type)
            {
                case "orderBook": MarketDataChanged?.Invoke(data.Deserialize<OrderBookEvent>(json)); break;
                case "orderBookStatus": OrderBookStatusChanged?.Invoke(data.Deserialize<OrderBookStatusEvent>(json)); break;
                case "accountState": AccountStateUpdated?.Invoke(data.Deserialize<AccountStateEvent>(json)); break;
                case "order": OrderChanged?.Invoke(data.Deserialize<Order.Order>(json)); break;
                case "execution": OrderExecuted?.Invoke(data.Deserialize<Execution>(json)); break;
                case "position": PositionChanged?.Invoke(data.Deserialize<PositionEvent>(json)); break;
                case "instructionRejected": InstructionRejected?.Invoke(data.Deserialize<InstructionRejectedEvent>(json)); break;
                case "historicMarketData":
                    HistoricMarketDataReceived?.Invoke((string)data["instructionId"],
                        data["urls"].AsArray().Select(u => new Uri((string)u)).ToList());
                    break;
            }
        }

        private void Call(string path, JsonNode body, Action<JsonNode> onReply, OnFailure failureCallback)
        {
            JsonNode reply;
            try
            {
                reply = transport.Post(path, body);
            }
            catch (Exception ex)
            {
                failureCallback?.Invoke(ex is RejectedException r ? r.Failure : new FailureResponse(ex));
                return;
            }
            onReply(reply);
        }

        private static JsonNode ToJson(object value) => JsonSerializer.SerializeToNode(value, value.GetType(), HttpTransport.Json);

        public void Logout(OnSuccess successCallback, OnFailure failureCallback) =>
            Call("public/security/logout", new JsonObject(), _ => successCallback?.Invoke(), failureCallback);

        public void Subscribe(SubscriptionRequest request, OnSuccess successCallback, OnFailure failureCallback) =>
            Call("secure/subscribe", new JsonObject { ["kind"] = request.Kind, ["instrumentId"] = request.InstrumentId },
                _ => successCallback?.Invoke(), failureCallback);

        public void SearchInstruments(SearchRequest request, OnSearchResponse searchCallback, OnFailure failureCallback) =>
            Call("secure/instrument/search", new JsonObject { ["query"] = request.QueryString, ["offsetInstrumentId"] = request.OffsetInstrumentId },
                reply => searchCallback(reply["instruments"].Deserialize<List<Instrument>>(HttpTransport.Json), (bool)reply["hasMoreResults"]),
                failureCallback);

        public void RequestAccountState(AccountStateRequest request, OnSuccess successCallback, OnFailure failureCallback) =>
            Call("secure/account/requestAccountState", new JsonObject(), _ => successCallback?.Invoke(), failureCallback);

        public void RequestHeartbeat(HeartbeatRequest request, OnSuccess successCallback, OnFailure failureCallback) =>
            Call("secure/read/heartbeat", new JsonObject { ["token"] = request.Token }, _ => successCallback?.Invoke(), failureCallback);

        public void RequestHistoricMarketData(IHistoricMarketDataRequest request, OnSuccess successCallback, OnFailure failureCallback)
        {
            var body = ToJson(request);
            body["kind"] = request is TopOfBookHistoricMarketDataRequest ? "topOfBook" : "aggregate";
            Call("secure/read/marketData/requestHistoricMarketData", body, _ => successCallback?.Invoke(), failureCallback);
        }

        /// <summary>Reads the file at the address (as the server's history event names it) and hands its bytes to the callback.</summary>
        public void OpenUri(Uri uri, OnUriResponse uriCallback, OnFailure failureCallback)
        {
            Stream stream;
            try
            {
                stream = transport.Get(uri);
            }
            catch (Exception ex)
            {
                failureCallback?.Invoke(ex is RejectedException r ? r.Failure : new FailureResponse(ex));
                return;
            }
            using (stream)
            using (var reader = new BinaryReader(stream))
                uriCallback(uri, reader);
        }

        private void Instruction(string path, JsonNode body, string instructionId, OnInstructionResponse callback, OnFailure failureCallback) =>
            Call(path, body, reply => callback?.Invoke((string)reply?["instructionId"] ?? instructionId), failureCallback);

        private void PlaceOrder(OrderSpecification spec, OnInstructionResponse callback, OnFailure failureCallback)
        {
            var body = ToJson(spec);
            body["kind"] = spec.Kind;
            body["price"] = spec.Price;
            Instruction("secure/trade/placeOrder", body, spec.InstructionId, callback, failureCallback);
        }

        public void PlaceMarketOrder(MarketOrderSpecification spec, OnInstructionResponse callback, OnFailure failureCallback) => PlaceOrder(spec, callback, failureCallback);
        public void PlaceLimitOrder(LimitOrderSpecification spec, OnInstructionResponse callback, OnFailure failureCallback) => PlaceOrder(spec, callback, failureCallback);
        public void PlaceStopOrder(StopOrderSpecification spec, OnInstructionResponse callback, OnFailure failureCallback) => PlaceOrder(spec, callback, failureCallback);

        public void PlaceClosingOrder(ClosingOrderSpecification spec, OnInstructionResponse callback, OnFailure failureCallback) =>
            Instruction("secure/trade/closeOutInstruction", ToJson(spec), spec.InstructionId, callback, failureCallback);

        public void CancelOrder(CancelOrderRequest request, OnInstructionResponse callback, OnFailure failureCallback) =>
            Instruction("secure/trade/cancel", ToJson(request), request.InstructionId, callback, failureCallback);

        public void AmendStops(AmendStopLossProfitRequest request, OnInstructionResponse callback, OnFailure failureCallback) =>
            Instruction("secure/trade/amendOrderStops", ToJson(request), request.InstructionId, callback, failureCallback);
    }
}
