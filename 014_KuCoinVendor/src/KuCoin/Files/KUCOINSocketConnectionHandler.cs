/*
 * Manages one KuCoin WebSocket connection. It opens the socket on the instance server endpoint
 * with the token added as a query parameter, keeps the link alive with pings, and sends queued
 * subscribe and unsubscribe requests in throttled batches. Subscribe only queues requests under a
 * lock. The sending timer, which Open starts along with the ping timer, drains those queues at
 * most ten messages per tick. Incoming text frames are parsed as JSON: pong replies end the
 * round-trip measurement, and all other frames are handed to the buffered processor that raises
 * MessageReceived. Close stops both timers and releases the socket.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Security.Authentication;
using System.Threading;
using System.Threading.Tasks;

using KUCOIN.API;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

using WebSocket4Net;

namespace KUCOIN.Files;

class KUCOINSocketConnectionHandler
{
    private readonly InstanceServer went;
    private readonly string passport;
    /// <summary>
    /// Measures the ping round trip. Each Ping restarts it and a matching pong stops it, so while a
    /// pong is outstanding RoundTripTime keeps growing.
    /// </summary>
    private readonly Stopwatch stopwatch;
    private readonly JsonSerializerSettings serializerSettings;
    /// <summary>
    /// The ping timer is created stopped and is started by a successful Open, using the server's
    /// PingInterval as its period.
    /// </summary>
    private readonly Timer timer;
    /// <summary>
    /// Drains the pending queues. It is created stopped, and Open starts it with a 1 ms period.
    /// </summary>
    private readonly Timer timerSending;
    private readonly ActionBufferedProcessor actionBufferedProcessor;
    private readonly WebSocket webSocket;
    /// <summary>
    /// Holds pending requests grouped by BaseTopic. Subscribe and Sending share it under
    /// lock(this).
    /// </summary>
    private readonly IDictionary<string, IList<SubscriptionRequest>> pendingSubscriptionRequests;
    private readonly IDictionary<string, IList<SubscriptionRequest>> pendingUnsubscriptionRequests;
    private readonly int subscriptionsBatchLimit;
    /// <summary>
    /// Net number of subscribe requests minus unsubscribe requests passed to Subscribe. IsEmpty and
    /// IsFull are based on it.
    /// </summary>
    private int subscriptionCoint;
    private string lastExceptionMessage;
    private Guid id;

    public int SubscriptionCoint
    {
        get => subscriptionCoint;
        private set => subscriptionCoint = value;
    }

    internal bool IsConnected => webSocket.State == WebSocketState.Open;

    internal string LastExceptionMessage
    {
        get => lastExceptionMessage;
        private set => lastExceptionMessage = value;
    }

    /// <summary>
    /// Equals the last round trip only after the matching pong has stopped the stopwatch.
    /// </summary>
    internal TimeSpan RoundTripTime => stopwatch.Elapsed;

    public bool IsEmpty => SubscriptionCoint == 0;

    public bool IsFull => SubscriptionCoint >= subscriptionsBatchLimit;

    public Guid Id
    {
        get => id;
        internal set => id = value;
    }

    internal event Action<JObject> MessageReceived;

    public KUCOINSocketConnectionHandler(InstanceServer servers, string token, Guid id, int subscriptionsBatchLimit)
    {
        this.went = servers;
        this.passport = token;
        this.Id = id;
        this.subscriptionsBatchLimit = subscriptionsBatchLimit;

        stopwatch = new Stopwatch();

        timer = new Timer(Ping, null, -1, -1);
        timerSending = new Timer(Sending, null, -1, -1);

        serializerSettings = new JsonSerializerSettings
        {
            NullValueHandling = NullValueHandling.Ignore,
        };

        pendingSubscriptionRequests = new Dictionary<string, IList<SubscriptionRequest>>();
        pendingUnsubscriptionRequests = new Dictionary<string, IList<SubscriptionRequest>>();
        actionBufferedProcessor = new ActionBufferedProcessor();

        webSocket = new WebSocket(
                 servers.Endpoint
            + $"?{RestApi.TOKEN_KEY}="
            + token,
            customHeaderItems: null,
            cookies: null,
            userAgent: null,
            origin: null,
            version: WebSocketVersion.None,
            httpConnectProxy: null,
            sslProtocols: SslProtocols.Tls12 | SslProtocols.Tls11 | SslProtocols.Tls);

        webSocket.Opened += WsOpenedEventHandler;
        webSocket.DataReceived += WsDataReceivedEventHandler;
        webSocket.MessageReceived += WsMessageReceivedEventHandler;
        webSocket.Error += WsErrorEventHandler;
        webSocket.Closed += WsClosedEventHandler;
    }

    internal bool Open(
        System.Threading.CancellationToken cancellationToken,
        out string exceptionMessage)
    {
        // Caps the connection attempt at 30 seconds, on top of whatever limit the caller's token
        // imposes.
        CancellationTokenSource timeoutSource = new CancellationTokenSource(TimeSpan.FromSeconds(30));
        Task<bool> openAsync = this.webSocket.OpenAsync();

        using (CancellationTokenSource connectionCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutSource.Token))
        {
            // Wait throws OperationCanceledException on timeout or caller cancellation, which is
            // reported as a failed open, so the lines below run only after OpenAsync completes.
            try
            {
                openAsync.Wait(connectionCts.Token);
            }
            catch (OperationCanceledException)
            {
                // Uses the timeout source to tell a timeout apart from caller cancellation. On
                // caller cancellation, the socket error text recorded by WsErrorEventHandler is
                // returned instead.
                exceptionMessage = timeoutSource.IsCancellationRequested ? RestApi.REQUEST_TIMED_OUT : LastExceptionMessage;
                return false;
            }

            bool result = openAsync.Result;

            // Even when the open succeeded, a timeout that fired meanwhile is still reported
            // through exceptionMessage.
            if (timeoutSource.IsCancellationRequested)
                exceptionMessage = RestApi.REQUEST_TIMED_OUT;
            else
                exceptionMessage = LastExceptionMessage;

            // Message dispatch and both timers run only for an opened socket. The first ping and
            // the first send tick fire immediately.
            if (result)
            {
                this.actionBufferedProcessor.Start();
                this.timer.Change(TimeSpan.Zero, TimeSpan.FromMilliseconds(this.went.PingInterval));
                this.timerSending.Change(TimeSpan.Zero, TimeSpan.FromMilliseconds(1));
            }

            return result;
        }
    }

    internal void Close()
    {
        // Teardown order: stop message dispatch, close and unhook the socket, dispose it, then
        // stop and dispose both timers.
        actionBufferedProcessor.Stop();

        this.webSocket.Close();

        this.webSocket.Opened -= WsOpenedEventHandler;
        this.webSocket.DataReceived -= WsDataReceivedEventHandler;
        this.webSocket.MessageReceived -= WsMessageReceivedEventHandler;
        this.webSocket.Error -= WsErrorEventHandler;
        this.webSocket.Closed -= WsClosedEventHandler;

        this.webSocket.Dispose();
        this.timer.Change(Timeout.Infinite, Timeout.Infinite);
        this.timer.Dispose();
        this.timerSending.Change(Timeout.Infinite, Timeout.Infinite);
        this.timerSending.Dispose();
    }

    internal void Subscribe(SubscriptionRequest request)
    {
        lock (this)
        {
            IDictionary<string, IList<SubscriptionRequest>> pendingRequests = null;

            // Subscribes go to one queue and raise the count. Unsubscribes go to the other queue
            // and lower it.
            if (request.IsSubscribe)
            {
                pendingRequests = pendingSubscriptionRequests;
                SubscriptionCoint++;
            }
            else
            {
                pendingRequests = pendingUnsubscriptionRequests;
                SubscriptionCoint--;
            }

            if (!pendingRequests.TryGetValue(request.BaseTopic, out IList<SubscriptionRequest> requests))
                pendingRequests[request.BaseTopic] = requests = new List<SubscriptionRequest>();

            // Merges symbols into the first queued request that holds fewer than 100 symbols. Once
            // no queued request has room, the incoming request is queued as it is and merging
            // stops. Example: a queued request with 99 symbols takes the first new symbol and
            // reaches 100. At the second symbol no request has room, so the incoming request is
            // added unchanged.
            if (request.IsBatchSupported)
            {
                SubscriptionRequest waitingRequest = GetWaitingRequest(requests);

                foreach (string symbol in request.Symbols)
                {
                    // Double check if the waiting request is full
                    if (waitingRequest != null && IsRequestFull(waitingRequest))
                        waitingRequest = GetWaitingRequest(requests);

                    if (waitingRequest == null)
                    {
                        requests.Add(request);
                        break;
                    }

                    waitingRequest.AddSymbol(symbol);
                }
            }
            else
                requests.Add(request);
        }
    }

    /// <summary>
    /// Returns the first queued request that still has room for symbols, or null if none does.
    /// </summary>
    private SubscriptionRequest GetWaitingRequest(IList<SubscriptionRequest> requests)
        => requests.FirstOrDefault(IsRequestEmpty);

    /// <summary>
    /// Each batched request is capped at 100 symbols.
    /// </summary>
    private bool IsRequestFull(SubscriptionRequest request)
        => request.Symbols.Count >= 100;

    /// <summary>
    /// Timer callback that sends at most 10 queued requests per tick, with unsubscriptions sent
    /// before subscriptions. Anything left over is sent on later ticks.
    /// </summary>
    private void Sending(object state)
    {
        // These checks run before the lock is taken. They skip idle ticks and keep requests queued
        // while the socket is not open.
        if (pendingSubscriptionRequests.Count == 0 && pendingUnsubscriptionRequests.Count == 0)
            return;

        if (!IsConnected)
            return;

        lock (this)
        {
            int count = 0;

            if (pendingUnsubscriptionRequests.Count > 0)
            {
                // Iterates a snapshot so entries can be removed from the dictionary inside the
                // loop. Topic lists that become empty are removed, so the Count checks above see
                // an empty queue.
                foreach (SubscriptionRequest request in pendingUnsubscriptionRequests.SelectMany(kvp => kvp.Value).ToList())
                {
                    if (count >= 10)
                        return;

                    SendOverSocket(request);
                    count++;
                    pendingUnsubscriptionRequests[request.BaseTopic].Remove(request);

                    if (pendingUnsubscriptionRequests[request.BaseTopic].Count == 0)
                        pendingUnsubscriptionRequests.Remove(request.BaseTopic);
                }
            }

            if (count >= 10)
                return;

            if (pendingSubscriptionRequests.Count > 0)
            {
                foreach (SubscriptionRequest request in pendingSubscriptionRequests.SelectMany(kvp => kvp.Value).ToList())
                {
                    if (count >= 10)
                        return;

                    SendOverSocket(request);
                    count++;
                    pendingSubscriptionRequests[request.BaseTopic].Remove(request);

                    if (pendingSubscriptionRequests[request.BaseTopic].Count == 0)
                        pendingSubscriptionRequests.Remove(request.BaseTopic);
                }
            }
        }
    }

    private void WsClosedEventHandler(object sender, EventArgs e)
    {
        Core.Instance.Loggers.Log(RestApi.KUCOIN_SOCKET_MESSAGE_HEADER + went.Endpoint + RestApi.KUCOIN_SOCKET_MESSAGE_CONNECTION_CLOSED, LoggingLevel.System, nameof(WsClosedEventHandler));
    }

    private void WsErrorEventHandler(object sender, SuperSocket.ClientEngine.ErrorEventArgs e)
    {
        // Stored so that Open can return the socket's error text when the attempt fails.
        LastExceptionMessage = RestApi.KUCOIN_SOCKET_MESSAGE_HEADER + went.Endpoint + RestApi.KUCOIN_SOCKET_MESSAGE_ERROR + e.Exception.Message;
    }

    /// <summary>
    /// Parses every text frame as a JObject. If parsing fails, the failure is logged and the frame
    /// is dropped.
    /// </summary>
    private void WsMessageReceivedEventHandler(object sender, MessageReceivedEventArgs e)
    {
        try
        {
            var json = JsonConvert.DeserializeObject<JObject>(e.Message);

            // A pong is only recognised while a ping is outstanding. It is consumed here and not
            // passed on to subscribers.
            if (this.stopwatch.IsRunning)
            {
                var type = json.SelectToken(RestApi.TYPE)?.Value<string>();
                if (type == RestApi.MESSAGE_PONG)
                {
                    this.stopwatch.Stop();
                    return;
                }
            }

            // Subscribers are invoked through the buffered processor, which Open starts and Close
            // stops.
            this.actionBufferedProcessor.Push(() => MessageReceived?.Invoke(json)); // fire and forget
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception, RestApi.KUCOIN_SOCKET_CONNECTION_HANDLER_MESSAGE_RECEIVED, LoggingLevel.System, nameof(WsMessageReceivedEventHandler));
        }
    }

    private void WsDataReceivedEventHandler(object sender, DataReceivedEventArgs e)
    {

    }

    private void WsOpenedEventHandler(object sender, EventArgs e)
    {
        Core.Instance.Loggers.Log(RestApi.KUCOIN_SOCKET_MESSAGE_HEADER + went.Endpoint + RestApi.KUCOIN_SOCKET_MESSAGE_CONNECTION_ESTABLISHED, LoggingLevel.System, nameof(WsOpenedEventHandler));
    }

    /// <summary>
    /// Ping timer callback. It restarts the round-trip stopwatch first, then sends the ping
    /// message.
    /// </summary>
    private void Ping(object state)
    {
        this.stopwatch.Restart();
        SendOverSocket(new PingRequest());
    }

    /// <summary>
    /// Serializes the request with null values omitted. If the socket is not open, the message is
    /// dropped without any error.
    /// </summary>
    protected void SendOverSocket(object request)
    {
        if (IsConnected)
            this.webSocket.Send(JsonConvert.SerializeObject(request, this.serializerSettings));
    }

    /// <summary>
    /// A request counts as waiting while it holds fewer than 100 symbols.
    /// </summary>
    private bool IsRequestEmpty(SubscriptionRequest request)
        => !IsRequestFull(request);
}
