/*
 * Spreads subscriptions across a pool of KuCoin socket connections, each opened with a token
 * fetched from the REST provider. Subscribe only records pending requests by topic. A one-second
 * timer, started by TryConnect, does the actual work. It passes each unsubscription to the
 * connection that owns the topic. It assigns each subscription to the first connection that isn't
 * full, and opens another connection in the background when every connection is full. Messages
 * from all connections are forwarded through MessageReceived. The first opened connection becomes
 * the primary: it supplies RoundTripTime and is not removed when it becomes empty, though
 * Disconnect still closes it along with the others.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using KUCOIN.API;

using Newtonsoft.Json.Linq;

using TradingPlatform.BusinessLayer;

namespace KUCOIN.Files;

class KUCOINSocketConnectionsHandler
{
    /// <summary>
    /// Upper bound on the process-wide connection count, checked by CanCreateNewConnection.
    /// </summary>
    private const int RAPID_CONNECT_PER_10S = 50;

    /// <summary>
    /// Static, so every instance shares this count. It goes up for each opened connection and down
    /// for each deleted one.
    /// </summary>
    private static int connectionCount;

    private readonly int connectionsLimit;
    private readonly int subscriptionsBatchLimit;
    private readonly KUCOINRestDataProvider restClient;

    /// <summary>
    /// Blocks CanCreateNewConnection while CreateNewConnection is running, so the timer cannot
    /// start a second attempt in parallel.
    /// </summary>
    private bool creatingNewConnection;
    private KUCOINSocketConnectionHandler primary;
    private readonly Timer timer;
    private readonly IDictionary<Guid, KUCOINSocketConnectionHandler> connectionHandlers;
    private readonly IDictionary<string, SubscriptionRequest> pendingSubscriptionRequests;
    private readonly IDictionary<string, SubscriptionRequest> pendingUnsubscriptionRequests;
    /// <summary>
    /// Maps each topic to the id of the connection that owns it. An entry is written when a
    /// subscription is assigned and removed when the topic is unsubscribed.
    /// </summary>
    private readonly IDictionary<string, Guid> topicToIdMap;

    private bool isPublicValue;

    internal event Action<JObject> MessageReceived;
    internal event Action<string> LastExceptionMessageForConnectionUpdated;

    public bool isPublic
    {
        get => isPublicValue;
        private set => isPublicValue = value;
    }

    public bool CanCreateNewConnection
        => !creatingNewConnection
        && connectionCount < RAPID_CONNECT_PER_10S;

    /// <summary>
    /// True only when a primary exists and every pooled connection is open.
    /// </summary>
    internal bool IsConnected
        => (primary?.IsConnected ?? false)
        && connectionHandlers.Values.All(x => x.IsConnected);

    internal TimeSpan RoundTripTime => primary.RoundTripTime;

    public KUCOINSocketConnectionsHandler(
        int connectionsLimit,
        int subscriptionsBatchLimit,
        bool isPublic,
        KUCOINRestDataProvider kucoinRestClient)
    {
        this.connectionsLimit = connectionsLimit;
        this.subscriptionsBatchLimit = subscriptionsBatchLimit;
        this.isPublic = isPublic;
        this.restClient = kucoinRestClient;

        this.timer = new Timer(OnTimer, null, -1, -1);

        connectionHandlers = new Dictionary<Guid, KUCOINSocketConnectionHandler>();
        pendingSubscriptionRequests = new Dictionary<string, SubscriptionRequest>();
        pendingUnsubscriptionRequests = new Dictionary<string, SubscriptionRequest>();
        topicToIdMap = new Dictionary<string, Guid>();
    }

    /// <summary>
    /// Opens up to connectionsLimit connections one after another. exceptionMessage ends up holding
    /// the result of the last attempt made. The timer starts either way, so pending requests wait
    /// until a connection exists.
    /// </summary>
    internal void TryConnect(
        System.Threading.CancellationToken cancellationToken,
        out string exceptionMessage)
    {
        exceptionMessage = null;

        for (int i = 0; i < this.connectionsLimit; i++)
        {
            if (CanCreateNewConnection)
                CreateNewConnection(cancellationToken, out exceptionMessage);
        }

        timer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(1));
    }

    internal void Disconnect()
    {
        timer.Change(Timeout.Infinite, Timeout.Infinite);

        foreach (Guid id in connectionHandlers.Keys.ToList())
            DeleteConnection(id);
    }

    /// <summary>
    /// Opposite pending requests for the same topic cancel out. Subscribing a topic that has a
    /// pending unsubscribe just drops that unsubscribe, and the reverse also holds. Repeating the
    /// same request replaces the earlier one.
    /// </summary>
    internal void Subscribe(SubscriptionRequest request)
    {
        lock (this)
        {
            if (request.IsSubscribe)
            {
                if (pendingUnsubscriptionRequests.ContainsKey(request.Topic))
                {
                    pendingUnsubscriptionRequests.Remove(request.Topic);
                    return;
                }
                pendingSubscriptionRequests[request.Topic] = request;
                return;
            }

            if (pendingSubscriptionRequests.ContainsKey(request.Topic))
            {
                pendingSubscriptionRequests.Remove(request.Topic);
                return;
            }

            pendingUnsubscriptionRequests[request.Topic] = request;
        }
    }

    /// <summary>
    /// Runs once per second after TryConnect.
    /// </summary>
    private void OnTimer(object state)
    {
        if (pendingSubscriptionRequests.Count == 0 && pendingUnsubscriptionRequests.Count == 0)
            return;

        lock (this)
        {
            // Handling unsubscribing requests

            if (pendingUnsubscriptionRequests.Count > 0)
            {
                foreach (SubscriptionRequest request in pendingUnsubscriptionRequests.Values)
                {
                    // Unsubscriptions for topics that are not mapped to a live connection are
                    // discarded by the Clear below.
                    if (topicToIdMap.TryGetValue(request.Topic, out Guid id)
                        && connectionHandlers.TryGetValue(id, out var socketHandler))
                    {
                        // Removing topic from according connection

                        socketHandler.Subscribe(request);
                        topicToIdMap.Remove(request.Topic);

                        // Removing empty connection

                        if (socketHandler.IsEmpty && primary != socketHandler)
                            Task.Factory.StartNew(() => DeleteConnection(socketHandler.Id));
                    }
                }
                pendingUnsubscriptionRequests.Clear();
            }

            // Handling subscription requests

            if (pendingSubscriptionRequests.Count > 0)
            {
                // Iterates a copy, because assigned requests are removed from the dictionary
                // inside the loop.
                var pendingRequests = pendingSubscriptionRequests.Values.ToList();

                KUCOINSocketConnectionHandler socketHandler = GetNextAvailableConnection();

                foreach (var request in pendingRequests)
                {
                    // Example: batch limit 2, one connection and three requests. The first two are
                    // assigned and the connection becomes full. No other connection has room, so a
                    // new connection is opened in the background and the third request stays
                    // pending for a later tick.
                    if (socketHandler != null && socketHandler.IsFull)
                        socketHandler = GetNextAvailableConnection();

                    // If all the existing connections are full, try connect again
                    if (socketHandler == null)
                    {
                        // When no connection may be created, the remaining requests stay pending
                        // and are retried on the next tick.
                        if (!CanCreateNewConnection)
                            break;

                        Task.Factory.StartNew(Connect);
                        return;
                    }

                    socketHandler.Subscribe(request);
                    pendingSubscriptionRequests.Remove(request.Topic);
                    topicToIdMap[request.Topic] = socketHandler.Id;
                }
            }
        }
    }

    private void OnMessageReceived(JObject message)
    {
        MessageReceived?.Invoke(message); // pass the message to up level
    }

    /// <summary>
    /// Fetches a token from the REST provider with a 10 second limit and picks the first WebSocket
    /// instance server. It then opens a handler on that server with a second 10 second limit. Only
    /// a handler that opens is added to the pool, counted, and made primary if no primary exists
    /// yet. Exceptions are logged and end the attempt without adding a connection.
    /// </summary>
    private void CreateNewConnection(
        System.Threading.CancellationToken cancellationToken,
        out string exceptionMessage)
    {
        exceptionMessage = null;

        try
        {
            this.creatingNewConnection = true;
            var id = Guid.NewGuid();

            using (CancellationTokenSource connectionCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, new CancellationTokenSource(TimeSpan.FromSeconds(10)).Token))
            {
                CancellationToken finalToken = connectionCts.Token;
                var token = this.restClient.GetPassword(finalToken, isPublic, out exceptionMessage);

                var endpoint = token.InstanceServers?.FirstOrDefault(x => x.IsWebsoketProtocol);

                if (endpoint != null)
                {
                    var provider = new KUCOINSocketConnectionHandler(endpoint, token.Token, id, this.subscriptionsBatchLimit);
                    finalToken = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, new CancellationTokenSource(TimeSpan.FromSeconds(10)).Token).Token;

                    if (provider.Open(finalToken, out exceptionMessage))
                    {
                        lock (this)
                            connectionHandlers[id] = provider;
                        provider.MessageReceived += OnMessageReceived;

                        connectionCount = Interlocked.Increment(ref connectionCount);

                        if (primary == null)
                            primary = provider;
                    }
                }
            }
            return;
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception, RestApi.KUCOIN_SOCKET_CONNECTIONS_HANDLER_CREATE_NEW_CONNECTION, LoggingLevel.System, nameof(CreateNewConnection));
            return;
        }
        finally
        {
            this.creatingNewConnection = false;
        }
    }

    /// <summary>
    /// Unknown ids are ignored, so a connection deleted twice is counted down only once.
    /// </summary>
    private void DeleteConnection(Guid id)
    {
        lock (this)
        {
            if (!connectionHandlers.TryGetValue(id, out var handler))
                return;

            connectionCount = Interlocked.Decrement(ref connectionCount);

            connectionHandlers.Remove(id);
            if (primary == handler)
                primary = null;
            handler.Close();
            handler.MessageReceived -= OnMessageReceived;
        }
    }

    private KUCOINSocketConnectionHandler GetNextAvailableConnection()
        => connectionHandlers.Values.FirstOrDefault(x => !x.IsFull);

    /// <summary>
    /// Background connect used by the timer, with no caller token. The resulting message is
    /// reported through LastExceptionMessageForConnectionUpdated.
    /// </summary>
    private void Connect()
    {
        CreateNewConnection(
            System.Threading.CancellationToken.None,
            out string exceptionMessage);

        LastExceptionMessageForConnectionUpdated?.Invoke(exceptionMessage);
    }
}
