/*
 * Maps listener stream subscriptions onto a pool of stream connections, each bound to one
 * topic-and-arguments key. Public Subscribe, Unsubscribe and RemoveListener only update the
 * listener wrapper and enqueue a request. A one-second timer drains the reconnection queue, then
 * the subscription queue, and uses per-name reference counts to decide which streams really need a
 * server subscribe or unsubscribe. It packs new streams into connections up to the per-connector
 * limit, closes connections left empty, pings connections for an average latency and silently
 * reconnects connections older than a configured period. Connection events pass messages to
 * subscribed listeners, and closed connections have their streams queued for resubscription.
 */
using System.Collections.Concurrent;
using System.Diagnostics;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business.EqualityComparers;
using StreamConnectionManager.Extensions;
using StreamConnectionManager.Models;

namespace StreamConnectionManager.Business;

internal class StreamConnectionManager : IListenerSupportStreamConnectionManager
{
    /// <summary>
    /// Timer tick interval. It is also the amount added to pingCounter on each tick, so the ping
    /// period is rounded up to whole ticks: a PingPeriod of 2500 ms fires on the third tick, when
    /// the counter reaches 3000.
    /// </summary>
    private const int TIMER_PERIOD_MS = 1000;

    private readonly StreamConnectionManagerConfig config;

    /// <summary>
    /// Open connections keyed by wrapper Id. The lookup in GetOrCreateStreamConnection, snapshots
    /// and removal all take connectionsCacheLocker.
    /// </summary>
    private readonly IDictionary<string, StreamConnectionWrapper> connectionsCache;

    private readonly object connectionsCacheLocker;

    /// <summary>
    /// Registered listeners keyed by listener Id. Subscribe and Unsubscribe throw for any Id not
    /// present here.
    /// </summary>
    private readonly ConcurrentDictionary<string, StreamListenerWrapper> listenersCache;

    /// <summary>
    /// Records which connection carries each stream. It is filled when a pack is subscribed and
    /// emptied in UnsubscribeStreams, so unsubscribes reach the right connection.
    /// </summary>
    private readonly IDictionary<StreamMetadata, StreamConnectionWrapper> connectionByStreamCache;
    /// <summary>
    /// Reference count per stream name across all listeners, so the server is asked to subscribe
    /// only on the first request and to unsubscribe only on the last release.
    /// </summary>
    private readonly StreamSubscriptionCache subscriptionCache;

    /// <summary>
    /// Subscribe and unsubscribe requests from the public calls, drained completely on each tick.
    /// </summary>
    private readonly ConcurrentQueue<StreamSubscriptionItem> subscriptionsQueue;
    /// <summary>
    /// Streams to resubscribe after a connection closed or none could be obtained.
    /// </summary>
    private readonly ConcurrentQueue<StreamSubscriptionItem> reconnectionQueue;

    private readonly Timer timer;

    /// <summary>
    /// Milliseconds accumulated since the last ping.
    /// </summary>
    private int pingCounter;
    /// <summary>
    /// Re-entrancy flags that make an overlapping timer tick skip work already running on another
    /// tick.
    /// </summary>
    private bool pingingNow, processRequestsNow;
    private bool isSilentReconnectionNow;

    internal StreamConnectionManager(StreamConnectionManagerConfig config)
    {
        this.config = config;

        connectionsCache = new Dictionary<string, StreamConnectionWrapper>();
        connectionsCacheLocker = new object();
        listenersCache = new ConcurrentDictionary<string, StreamListenerWrapper>();
        connectionByStreamCache = new Dictionary<StreamMetadata, StreamConnectionWrapper>();
        subscriptionCache = new StreamSubscriptionCache();
        subscriptionsQueue = new ConcurrentQueue<StreamSubscriptionItem>();
        reconnectionQueue = new ConcurrentQueue<StreamSubscriptionItem>();

        // The timer is created idle and then started with a one-second delay and a one-second
        // period.
        timer = new Timer(TimerCallback);
        timer.Change(TimeSpan.FromMilliseconds(TIMER_PERIOD_MS), TimeSpan.FromMilliseconds(TIMER_PERIOD_MS));
    }

    #region IListenerSupportStreamConnectionManager Members

    IStreamListener[] IListenerSupportStreamConnectionManager.Listeners =>
        listenersCache.Values.Select(i => i.StreamListener).ToArray();

    void IListenerSupportStreamConnectionManager.AddListener(IStreamListener streamListener)
    {
        // TryAdd ignores a second listener with the same Id, and the first wrapper stays
        // registered.
        listenersCache.TryAdd(streamListener.Id, new StreamListenerWrapper(streamListener));
    }

    void IListenerSupportStreamConnectionManager.RemoveListener(IStreamListener streamListener)
    {
        // An unknown listener has nothing to release.
        if (!listenersCache.Remove(streamListener.Id, out var listener))
        {
            return;
        }

        if (listener.SubscribedStreams.Any())
        {
            // Queues an unsubscribe for every stream the listener held, so the reference counts
            // drop on the next tick. The request has no callback.
            subscriptionsQueue.Enqueue(new StreamSubscriptionItem(string.Empty, listener.SubscribedStreams, false));
        }
    }

    #endregion

    #region Private methods

    /// <summary>
    /// Runs on the timer thread. Reconnections are handled before new requests, each phase in its
    /// own try block so a failure in one does not skip the other.
    /// </summary>
    private void ProcessRequestsQueue()
    {
        // && binds tighter than ||, so this returns when a run is already in progress or when both
        // queues are empty.
        if (processRequestsNow || subscriptionsQueue.IsEmpty && reconnectionQueue.IsEmpty)
        {
            return;
        }

        processRequestsNow = true;

        try
        {
            // The count is captured first because a failed resubscribe enqueues into this same
            // queue. Bounding the loop leaves those items for the next tick instead of retrying
            // them endlessly within one tick.
            var reconnectionCount = reconnectionQueue.Count;
            while (reconnectionCount-- > 0 && reconnectionQueue.TryDequeue(out var reconnectionItem))
            {
                ReconnectStreams(reconnectionItem);
            }
        }
        catch (Exception ex)
        {
            OnError(ex, true);
        }

        try
        {
            // These sets cancel a subscribe against an unsubscribe of the same stream within one
            // tick. For example, listener A releases X (count 1→0, X pending unsubscribe), then B
            // subscribes X (count 0→1), which removes X from pendingUnsubscribed, so no server
            // call is made for X.
            var pendingSubscribed = new HashSet<StreamMetadata>();
            var pendingUnsubscribed = new HashSet<StreamMetadata>();

            var subscriptionCallbacks = new List<Action>();

            while (subscriptionsQueue.TryDequeue(out var subscriptionItem))
            {
                if (subscriptionItem.IsSubscribe)
                {
                    foreach (var stream in subscriptionItem.Streams)
                    {
                        // The count is incremented even when this request only cancels a pending
                        // unsubscribe.
                        subscriptionCache.SubscribeRequest(stream.Name, out var subscribeNeeded);

                        if (pendingUnsubscribed.Contains(stream))
                        {
                            pendingUnsubscribed.Remove(stream);
                        }
                        else
                        {
                            if (subscribeNeeded)
                            {
                                pendingSubscribed.Add(stream);
                            }
                        }
                    }
                }
                else
                {
                    foreach (var stream in subscriptionItem.Streams)
                    {
                        subscriptionCache.UnsubscribeRequest(stream.Name, out var unsubscribeNeeded);

                        if (pendingSubscribed.Contains(stream))
                        {
                            pendingSubscribed.Remove(stream);
                        }
                        else
                        {
                            if (unsubscribeNeeded)
                            {
                                pendingUnsubscribed.Add(stream);
                            }
                        }
                    }
                }

                // Callbacks are collected and run only after the batched server calls for this
                // tick have been made.
                if (subscriptionItem.Callback is not null)
                {
                    subscriptionCallbacks.Add(subscriptionItem.Callback);
                }
            }

            if (pendingUnsubscribed.Any())
            {
                UnsubscribeStreams(pendingUnsubscribed);
            }

            if (pendingSubscribed.Any())
            {
                SubscribeStreams(pendingSubscribed);
            }

            foreach (var callback in subscriptionCallbacks)
            {
                callback();
            }

            // Closes connections whose SubscribedStreams are now empty, for example after the
            // unsubscribes above.
            DisconnectEmptyConnections();
        }
        catch (Exception ex)
        {
            OnError(ex, true);
        }
        finally
        {
            // Clearing the flag in finally keeps an exception from blocking all later ticks.
            processRequestsNow = false;
        }
    }

    /// <summary>
    /// Resubscribes only the streams whose names still have a positive count, dropping those every
    /// listener released while waiting. The connection key comes from the first stream. Items come
    /// from one closed connection or from one keyed SubscribeStreams call, so all their streams
    /// share that key.
    /// </summary>
    private void ReconnectStreams(StreamSubscriptionItem subscriptionItem)
    {
        var streamsToReconnect = new List<StreamMetadata>();

        // Membership is checked by name, because the reference-count cache is keyed by name only.
        var allSubscribedStreams = new HashSet<string>(subscriptionCache.GetSubscribedStreams());

        foreach (var stream in subscriptionItem.Streams)
        {
            if (allSubscribedStreams.Contains(stream.Name))
            {
                streamsToReconnect.Add(stream);
            }
        }

        if (!streamsToReconnect.Any())
        {
            return;
        }

        var streamKey = new StreamConnectionKey(
            streamsToReconnect.First().Topic,
            streamsToReconnect.First().Arguments);

        OnLog($"Reconnect stream attempted ({streamKey})");
        OnDebugLog($"Reconnect stream attempted. Id = {subscriptionItem.StreamId}, Topic = {streamKey.Topic}, Arguments = {streamKey.Arguments}, Streams = {string.Join(",", streamsToReconnect.Select(s => s.Name))}");

        SubscribeStreams(streamKey, streamsToReconnect);
    }

    /// <summary>
    /// Groups streams by the connection recorded for them, so each connection gets a single
    /// unsubscribe call. Streams with no recorded connection are skipped, and each mapping is
    /// removed before the call.
    /// </summary>
    private void UnsubscribeStreams(HashSet<StreamMetadata> streamsMetadata)
    {
        try
        {
            var requests = new Dictionary<StreamConnectionWrapper, List<StreamMetadata>>();

            foreach (var streamMetadata in streamsMetadata)
            {
                if (connectionByStreamCache.TryGetValue(streamMetadata, out var connectionWrapper))
                {
                    connectionByStreamCache.Remove(streamMetadata);

                    if (!requests.TryGetValue(connectionWrapper, out var list))
                    {
                        requests.Add(connectionWrapper, list = new List<StreamMetadata>());
                    }

                    list.Add(streamMetadata);
                }
            }

            foreach (var (connectionWrapper, list) in requests)
            {
                connectionWrapper.Unsubscribe(list.ToArray(), CancellationToken.None);
            }
        }
        catch (Exception ex)
        {
            // Errors are reported as non-critical and swallowed, so ProcessRequestsQueue still
            // goes on to the subscribes.
            OnError(ex);
        }
    }

    /// <summary>
    /// Groups streams by topic and arguments, because a connection is opened for one key with the
    /// arguments in its URL.
    /// </summary>
    private void SubscribeStreams(HashSet<StreamMetadata> streamsMetadata)
    {
        var autoSubscribeGroups = new Dictionary<StreamConnectionKey, List<StreamMetadata>>();
        foreach (var streamMetadata in streamsMetadata)
        {
            var autoSubscribeKey = new StreamConnectionKey(streamMetadata.Topic, streamMetadata.Arguments);

            if (!autoSubscribeGroups.TryGetValue(autoSubscribeKey, out var group))
            {
                autoSubscribeGroups.Add(autoSubscribeKey, group = new List<StreamMetadata>());
            }

            group.Add(streamMetadata);
        }

        foreach (var (autoSubscribeKey, group) in autoSubscribeGroups)
        {
            SubscribeStreams(autoSubscribeKey, group);
        }
    }

    /// <summary>
    /// Fills connections one pack at a time. Each pass gets a connection with spare room and takes
    /// as many of the remaining streams as fit. With a limit of 100, a connection holding 30 and
    /// 150 streams, the first pack is 70 and index becomes 70. Index can pass Count after a final
    /// short pack, which ends the loop.
    /// </summary>
    private void SubscribeStreams(
        StreamConnectionKey streamKey,
        ICollection<StreamMetadata> streams)
    {
        try
        {
            var index = 0;
            while (index < streams.Count)
            {
                var connectionWrapper = GetOrCreateStreamConnection(streamKey, CancellationToken.None);

                if (connectionWrapper == null)
                {
                    // When no connection can be obtained, the streams from index onward go to the
                    // reconnection queue and are retried on a later tick through ReconnectStreams.
                    reconnectionQueue.Enqueue(new StreamSubscriptionItem(string.Empty, streams.Skip(index).ToArray(), true));
                    break;
                }

                var streamsCountCanBeSubscribed = config.Limits.MaxStreamsPerConnector - connectionWrapper.SubscribedStreams.Length;

                var streamsPack = streams.Skip(index).Take(Math.Min(streamsCountCanBeSubscribed, streams.Count - index))
                    .ToArray();

                index += streamsCountCanBeSubscribed;

                foreach (var stream in streamsPack)
                {
                    // Recorded so UnsubscribeStreams can route these streams to this connection.
                    // An entry left from an earlier connection is overwritten.
                    connectionByStreamCache[stream] = connectionWrapper;
                }

                OnDebugLog("Subscribe part of streams: connector: " + connectionWrapper.Id + ", streams: " + string.Join(' ', streamsPack.Select(i => i.Name)));
                connectionWrapper.Subscribe(streamsPack, CancellationToken.None);
            }
        }
        catch (Exception ex)
        {
            OnError(ex);
        }
    }

    /// <summary>
    /// Under the lock, reuses the first connected wrapper with this key and fewer than
    /// MaxStreamsPerConnector streams, otherwise connects a new one. The lock covers the connect,
    /// so a concurrent caller such as SendRequest waits and then sees the added connection. On
    /// failure it raises a critical error and returns null.
    /// </summary>
    private StreamConnectionWrapper GetOrCreateStreamConnection(
        StreamConnectionKey streamKey,
        CancellationToken cancellationToken)
    {
        StreamConnectionWrapper streamsConnectionWrapper;

        lock (connectionsCacheLocker)
        {
            streamsConnectionWrapper = connectionsCache.Values.FirstOrDefault(
                wrapper => wrapper.IsConnected && wrapper.Key == streamKey && wrapper.SubscribedStreams.Length < config.Limits.MaxStreamsPerConnector);

            if (streamsConnectionWrapper == null)
            {
                streamsConnectionWrapper = EstablishStreamConnector(streamKey, CancellationToken.None);
            }
        }

        if (streamsConnectionWrapper == null)
        {
            OnError(
                $"Can't find available stream for {streamKey}",
                isCritical: true);
        }

        return streamsConnectionWrapper;
    }

    /// <summary>
    /// Handlers are attached before Connect, so events raised while connecting already reach the
    /// manager. A failed connect returns null and the wrapper is not cached.
    /// </summary>
    private StreamConnectionWrapper EstablishStreamConnector(
        StreamConnectionKey streamKey,
        CancellationToken cancellationToken)
    {
        var connectionWrapper = new StreamConnectionWrapper(streamKey, StreamConnectionLibrary.NativeDotNet, config);

        connectionWrapper.Message += StreamConnectionOnMessage;
        connectionWrapper.Error += StreamConnectionOnError;
        connectionWrapper.Disconnected += StreamConnectionOnClosed;
        connectionWrapper.DebugLog += StreamOnDebugLog;

        var url = config.Endpoint;

        if (config.UrlHandler is not null)
        {
            // UrlHandler may rewrite the endpoint for each key before the arguments are appended.
            url = config.UrlHandler(url, streamKey);
        }

        if (!string.IsNullOrEmpty(streamKey.Arguments))
        {
            // Arguments become the query string: endpoint E with arguments "a=1" gives "E?a=1".
            url += $"?{streamKey.Arguments}";
        }

        var success = connectionWrapper.Connect(new Uri(url), cancellationToken);

        if (!success)
        {
            return null;
        }

        // Only successful connections are cached. The caller already holds connectionsCacheLocker
        // here.
        connectionsCache.Add(connectionWrapper.Id, connectionWrapper);

        return connectionWrapper;
    }

    private void StreamOnDebugLog(object sender, StreamConnectionEventArgs e)
    {
        OnDebugLog(e.Text);
    }

    #endregion

    #region IStreamConnectionManager Members

    public event EventHandler<StreamConnectionEventArgs> Log;
    public event EventHandler<StreamConnectionEventArgs> Error;
    public event EventHandler<StreamConnectionEventArgs> StreamConnectionDisconnected;

    public TimeSpan Ping { get; private set; }

    /// <summary>
    /// Adds the streams to the listener wrapper at once, so messages for them reach this listener
    /// as soon as any connection delivers them. The server-side subscribe waits for the next tick,
    /// where the callback also runs on the timer thread. Throws ArgumentException for an
    /// unregistered listener.
    /// </summary>
    public void Subscribe(IStreamListener listener, StreamMetadata[] streams, Action callback)
    {
        if (!listenersCache.TryGetValue(listener.Id, out var listenerWrapper))
        {
            throw new ArgumentException($"Unregistered listener {listener.Id}");
        }

        listenerWrapper.AddToSubscribedStreams(streams);

        subscriptionsQueue.Enqueue(new StreamSubscriptionItem(string.Empty, streams, true, callback));
    }

    /// <summary>
    /// The streams are removed from the wrapper immediately, so the listener stops getting their
    /// messages before the server unsubscribe is sent on the next tick.
    /// </summary>
    public void Unsubscribe(IStreamListener listener, StreamMetadata[] streams, Action callback)
    {
        if (!listenersCache.TryGetValue(listener.Id, out var listenerWrapper))
        {
            throw new ArgumentException($"Unregistered listener {listener.Id}");
        }

        listenerWrapper.RemoveFromSubscribedStreams(streams);

        subscriptionsQueue.Enqueue(new StreamSubscriptionItem(string.Empty, streams, false, callback));
    }

    /// <summary>
    /// Runs on the caller's thread and may open a new connection for the key. Returns null when no
    /// connection can be obtained.
    /// </summary>
    public object SendRequest(StreamConnectionKey streamKey, object message, CancellationToken cancellationToken)
    {
        var connectionWrapper = GetOrCreateStreamConnection(streamKey, cancellationToken);

        return connectionWrapper?.SendRequest(message, cancellationToken);
    }

    #endregion

    #region IDisposable Members

    /// <summary>
    /// Disabling the timer first stops further ticks. Queued requests are left unprocessed, and
    /// every cached connection is closed.
    /// </summary>
    public void Dispose()
    {
        timer.Change(-1, -1);

        // A snapshot is needed because DisconnectStreamConnector removes entries from the
        // dictionary.
        var connections = connectionsCache.Values.ToArray();

        foreach (var connection in connections)
        {
            DisconnectStreamConnector(connection);
        }
    }

    #endregion

    #region Private methods

    /// <summary>
    /// Events without stream metadata or a parsed message are dropped.
    /// </summary>
    private void StreamConnectionOnMessage(object sender, StreamConnectionEventArgs e)
    {
        if (e.StreamMetadata == null || e.ParsedMessage == null)
        {
            return;
        }

        NotifyListenersOnNewMessage(e.StreamMetadata, e.ParsedMessage);
    }

    private void StreamConnectionOnError(object sender, StreamConnectionEventArgs e)
    {
        OnError(sender, e.Error);
    }

    /// <summary>
    /// Drops the closed connection from the cache, then queues its streams for resubscription when
    /// there is no predicate or the predicate allows it for the key. Otherwise the error is marked
    /// critical. Either way StreamConnectionDisconnected is raised.
    /// </summary>
    private void StreamConnectionOnClosed(object sender, StreamConnectionEventArgs e)
    {
        var streamWrapper = sender as StreamConnectionWrapper;

        if (streamWrapper is null)
        {
            return;
        }

        OnDebugLog("StreamConnectionOnClosed: " + streamWrapper.Format());

        DisconnectStreamConnector(streamWrapper);

        var error = e.Error;

        if (config.IsReconnectionAllowedPredicate is null || config.IsReconnectionAllowedPredicate.Invoke(streamWrapper.Key))
        {
            reconnectionQueue.Enqueue(new StreamSubscriptionItem(streamWrapper.Id, streamWrapper.SubscribedStreams, true));
        }
        else
        {
            // The with expression yields a copy with IsCritical set and leaves the received error
            // unchanged.
            error = error with { IsCritical = true };
        }

        OnStreamConnectionDisconnected(sender, error);
    }

    /// <summary>
    /// Each tick runs three steps in order on the timer thread: process the queues, ping when the
    /// period is due, then check for silent reconnection.
    /// </summary>
    private void TimerCallback(object? state)
    {
        ProcessRequestsQueue();

        if (config.PingPeriod.HasValue)
        {
            pingCounter += TIMER_PERIOD_MS;

            if (pingCounter >= config.PingPeriod.Value.TotalMilliseconds)
            {
                pingCounter = 0;
                PingAction();
            }
        }

        // The flag skips this step on an overlapping tick, and any exception from it is discarded.
        if (config.SilentReconnectionPeriod.HasValue && !isSilentReconnectionNow)
        {
            try
            {
                isSilentReconnectionNow = true;

                RunSilentReconnectionIfRequired();
            }
            catch
            {
                // not used
            }
            finally
            {
                isSilentReconnectionNow = false;
            }
        }
    }

    /// <summary>
    /// Takes the snapshot under the lock, then disconnects outside it, because
    /// DisconnectStreamConnector takes the lock itself.
    /// </summary>
    private void DisconnectEmptyConnections()
    {
        StreamConnectionWrapper[] connectionWrappers;

        lock (connectionsCacheLocker)
        {
            connectionWrappers = connectionsCache.Values.ToArray();
        }

        var emptyWrappers = connectionWrappers.Where(c => !c.SubscribedStreams.Any());

        foreach (var wrapper in emptyWrappers)
        {
            DisconnectStreamConnector(wrapper);
        }
    }

    /// <summary>
    /// Handlers are detached before Disconnect, so a deliberate disconnect does not re-enter
    /// StreamConnectionOnClosed and queue a reconnection.
    /// </summary>
    private void DisconnectStreamConnector(StreamConnectionWrapper connectionWrapper)
    {
        lock (connectionsCacheLocker)
        {
            connectionsCache.Remove(connectionWrapper.Id);
        }

        connectionWrapper.Message -= StreamConnectionOnMessage;
        connectionWrapper.Error -= StreamConnectionOnError;
        connectionWrapper.Disconnected -= StreamConnectionOnClosed;
        connectionWrapper.DebugLog -= StreamOnDebugLog;

        if (connectionWrapper.IsConnected)
        {
            connectionWrapper.Disconnect();
        }
    }

    /// <summary>
    /// Delivers only to listeners whose wrapper holds the stream under
    /// StreamMetadataEqualityComparer. Listener exceptions are swallowed in the wrapper.
    /// </summary>
    private void NotifyListenersOnNewMessage(StreamMetadata streamMetadata, object message)
    {
        foreach (var listener in listenersCache.Values)
        {
            if (listener.IsSubscribed(streamMetadata))
            {
                listener.NotifyListenerOnMessage(streamMetadata, message);
            }
        }
    }

    /// <summary>
    /// Every listener is notified, whether or not it holds streams on that key.
    /// </summary>
    private void NotifyListenersOnStreamReconnected(StreamConnectionKey streamConnectionKey)
    {
        foreach (var listener in listenersCache.Values)
        {
            listener.NotifyListenerOnStreamReconnected(streamConnectionKey);
        }
    }

    /// <summary>
    /// Text goes to the debug logger and is also raised through the Log event.
    /// </summary>
    private void OnLog(string text)
    {
        OnDebugLog(text);

        Log?.Invoke(this, new StreamConnectionEventArgs { Text = text });
    }

    private void OnDebugLog(string text)
    {
        config.DebugLogger?.Log(text);
    }

    private void OnError(string errorText, int? errorCode = null, bool isCritical = false)
    {
        OnError(this, new StreamConnectionError(errorText) { Code = errorCode, IsCritical = isCritical });
    }

    private void OnError(Exception ex, bool isFatal = false)
    {
        OnError(this, new StreamConnectionError(ex.GetMessageRecursive()) { IsCritical = isFatal });
    }

    /// <summary>
    /// The sender is either a connection wrapper, whose Format text is added to the debug line, or
    /// the manager itself. It is passed on unchanged to Error subscribers.
    /// </summary>
    private void OnError(object sender, StreamConnectionError error)
    {
        var eventPrefix = nameof(OnError);
        var streamWrapper = sender as StreamConnectionWrapper;

        if (streamWrapper is not null)
        {
            OnDebugLog($"{eventPrefix}: Error: {error}, {streamWrapper.Format()}");
        }
        else
        {
            OnDebugLog($"{eventPrefix}: {error}");
        }

        Error?.Invoke(sender, new StreamConnectionEventArgs { Error = error });
    }

    private void OnStreamConnectionDisconnected(object sender, StreamConnectionError error)
    {
        StreamConnectionDisconnected?.Invoke(sender, new StreamConnectionEventArgs { Error = error });
    }

    /// <summary>
    /// Pings each connection in turn and times it. Failed pings are skipped, and Ping becomes the
    /// mean of the successful ones, for example 10 ms and 30 ms give 20 ms. Ping keeps its previous
    /// value when none succeed.
    /// </summary>
    private void PingAction()
    {
        try
        {
            if (pingingNow)
            {
                return;
            }

            StreamConnectionWrapper[] connections;

            lock (connectionsCacheLocker)
            {
                connections = connectionsCache.Values.ToArray();
            }

            // Returns before setting the flag, and finally still clears it harmlessly.
            if (connections.Length == 0)
            {
                return;
            }

            pingingNow = true;

            var pings = new List<TimeSpan>();

            var stopwatch = new Stopwatch();

            foreach (var connection in connections)
            {
                try
                {
                    stopwatch.Restart();
                    connection.Ping(CancellationToken.None);
                    stopwatch.Stop();

                    pings.Add(stopwatch.Elapsed);
                }
                catch
                {
                    // not used
                }
            }

            if (pings.Count > 0)
            {
                Ping = TimeSpan.FromTicks((long)pings.Average(i => i.Ticks));
            }
        }
        catch (Exception ex)
        {
            OnError(ex);
        }
        finally
        {
            pingingNow = false;
        }
    }

    /// <summary>
    /// Selects connections that have a ConnectedTime and have been connected longer than the
    /// period, then reconnects them in parallel, notifying all listeners after each one. The lock
    /// is held throughout, so methods that take it wait until every reconnect finishes.
    /// </summary>
    private void RunSilentReconnectionIfRequired()
    {
        if (!config.SilentReconnectionPeriod.HasValue)
        {
            return;
        }

        lock (connectionsCacheLocker)
        {
            var nowTime = DateTime.UtcNow;

            var readyForReconnectionConnectionWrappers = connectionsCache.Values.Where(c =>
                    c.ConnectedTime !=
                    default
                    && nowTime - c.ConnectedTime > config.SilentReconnectionPeriod.Value)
                .ToArray();

            if (!readyForReconnectionConnectionWrappers.Any())
            {
                return;
            }

            readyForReconnectionConnectionWrappers.AsParallel().WithDegreeOfParallelism(Environment.ProcessorCount)
                .ForAll(w =>
                {
                    OnLog("Stream silent reconnection... (Connector: " + w.Format() + ")");

                    w.SilentReconnect();

                    NotifyListenersOnStreamReconnected(w.Key);

                    OnLog("Stream silent reconnection finished. (Connector: " + w.Format() + ")");
                });
        }
    }

    #endregion

    #region Inner classes

    /// <summary>
    /// Per-listener record of the streams it asked for, compared with
    /// StreamMetadataEqualityComparer. Message delivery is decided from this record.
    /// </summary>
    private class StreamListenerWrapper(IStreamListener streamListener)
    {
        private readonly HashSet<StreamMetadata> subscribedStreams = new HashSet<StreamMetadata>(new StreamMetadataEqualityComparer());

        public IStreamListener StreamListener { get; } = streamListener;

        public StreamMetadata[] SubscribedStreams => subscribedStreams.ToArray();

        public void AddToSubscribedStreams(params StreamMetadata[] streams)
        {
            foreach (var stream in streams)
            {
                subscribedStreams.Add(stream);
            }
        }

        public void RemoveFromSubscribedStreams(params StreamMetadata[] streams)
        {
            foreach (var stream in streams)
            {
                subscribedStreams.Remove(stream);
            }
        }

        public bool IsSubscribed(StreamMetadata streamMetadata)
        {
            return subscribedStreams.Contains(streamMetadata);
        }

        public void NotifyListenerOnMessage(StreamMetadata streamMetadata, object message)
        {
            try
            {
                // Swallowing listener exceptions keeps one failing listener from stopping delivery
                // to the others or the connection's message handling.
                StreamListener?.OnMessage(streamMetadata, message);
            }
            catch
            {
                // not used
            }
        }

        public void NotifyListenerOnStreamReconnected(StreamConnectionKey streamConnectionKey)
        {
            try
            {
                StreamListener?.OnStreamReconnected(streamConnectionKey);
            }
            catch
            {
                // not used
            }
        }
    }

    /// <summary>
    /// Reference count per stream name. Only its own methods take the lock, and entries stay in the
    /// dictionary at zero rather than being removed.
    /// </summary>
    private class StreamSubscriptionCache : Dictionary<string, int>
    {
        private readonly object locker;

        public StreamSubscriptionCache()
        {
            locker = new object();
        }

        /// <summary>
        /// Absent gives 1 and needed. A count of 0 after a full release gives 1 and needed. A count
        /// of 2 gives 3 and not needed.
        /// </summary>
        public void SubscribeRequest(string stream, out bool subscribeNeeded)
        {
            lock (locker)
            {
                if (TryGetValue(stream, out var counter))
                {
                    this[stream]++;
                    subscribeNeeded = counter == 0;
                    return;
                }

                this[stream] = 1;
                subscribeNeeded = true;
            }
        }

        /// <summary>
        /// A count of 1 gives 0 and needed, and 3 gives 2 and not needed. An absent name gives not
        /// needed and creates no entry.
        /// </summary>
        public void UnsubscribeRequest(string stream, out bool unsubscribeNeeded)
        {
            lock (locker)
            {
                if (TryGetValue(stream, out var counter))
                {
                    this[stream]--;
                    unsubscribeNeeded = counter == 1;
                    return;
                }

                unsubscribeNeeded = false;
            }
        }

        /// <summary>
        /// Yields the names whose count is above zero.
        /// </summary>
        public IEnumerable<string> GetSubscribedStreams()
        {
            lock (locker)
            {
                return this.Where(i => i.Value > 0).Select(i => i.Key);
            }
        }
    }

    #endregion
}
