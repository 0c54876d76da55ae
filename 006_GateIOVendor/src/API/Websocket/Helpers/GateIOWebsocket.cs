/*
 * Keeps one Gate.io websocket connection for a spot or futures market and turns its traffic into
 * events. Subscribe and Unsubscribe only queue channel/payload pairs under a lock; a one-second
 * timer started by Open drains those queues into one request per channel, while Ordering and
 * Disordering send at once. A second timer sends a ping every 25 seconds and restarts a stopwatch
 * that the matching pong stops, which gives RoundTripTime. Every other inbound JSON object goes to
 * poll subscribers along with the market type. Close stops both timers and drops any requests
 * still queued.
 */
namespace GateIOVendor.API.Websocket.Helpers
{
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using System;
    using System.Collections.Generic;
    using System.Collections.Concurrent;
    using System.Linq;
    using System.Security.Cryptography;
    using System.Threading;
    using System.IO;
    using System.IO.Compression;
    using System.Diagnostics;
    using GateIOVendor.API.Websocket.Models;
    using WebSocket4Net;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;

    // https://www.gate.io/docs/developers/apiv4/ws/en/
    internal class GateIOWebsocket
    {
        private const string wsSpotPingChannel = "spot.ping";
        private const string wsSpotPongChannel = "spot.pong";
        private const string wsFuturesPingChannel = "futures.ping";
        private const string wsFuturesPongChannel = "futures.pong";

        public const string wsBookTickerFrequency = "100ms"; // Gate.io book ticker frequency is 100 ms
        public const string wsOrderBookFullDepth = "0";      // Zero means all
        public const string wsOrderBookDepthLevel = "100";
        /// <summary>
        /// The ping channel sent by the keep-alive timer and the pong event that stops the
        /// round-trip stopwatch; both are picked in the constructor from the market type.
        /// </summary>
        private readonly string wsPingChannel, wsPongChannel;

        protected readonly WebSocket wsclient;
        protected readonly ActionBufferedProcessor processor;

        /// <summary>
        /// Pending subscriptions keyed by channel, each holding the payloads to send for it;
        /// guarded by queueLocker and emptied by the health timer.
        /// </summary>
        private readonly Dictionary<string, List<string>> subscribed;
        /// <summary>
        /// Pending unsubscriptions with the same shape and lock; Subscribe removes matching entries
        /// from here instead of queueing both.
        /// </summary>
        private readonly Dictionary<string, List<string>> unsubscribed;
        /// <summary>
        /// When false, Open does not start the flush timer, so queued Subscribe and Unsubscribe
        /// calls stay pending.
        /// </summary>
        private bool isKeepAliveOnConnectionAlive;
        private readonly JsonSerializerSettings serializerSettings;
        private Timer connectionHealthTimer, keepAliveTimer;
        /// <summary>
        /// Runs from each ping until its pong arrives; while a pong is awaited, RoundTripTime keeps
        /// growing, so a stalled link shows as a rising value.
        /// </summary>
        private readonly Stopwatch RoundTripStopwatch;
        private readonly object queueLocker;

        private readonly GateIOWebsocketType websocketType;

        public WebSocketState State { get { return wsclient.State; } }
        public TimeSpan RoundTripTime { get { return RoundTripStopwatch.Elapsed; } }

        /// <summary>
        /// Not raised for a pong that answers an outstanding ping; exceptions thrown by handlers
        /// are caught and logged in OnMessage.
        /// </summary>
        public event Action<JObject, GateIOWebsocketType> poll;

        public GateIOWebsocket(string endpoint, GateIOWebsocketType websocketType, bool isKeepAliveOnConnectionAlive = true)
        {
            // TLS 1.2, 1.1 and 1.0 are allowed. The library's own ping is turned off, so liveness
            // rests on the channel-level ping sent by keepAliveTimer.
            wsclient = new WebSocket(endpoint, string.Empty, null, null, string.Empty, string.Empty, WebSocketVersion.None, null, System.Security.Authentication.SslProtocols.Tls12 | System.Security.Authentication.SslProtocols.Tls11 | System.Security.Authentication.SslProtocols.Tls, 0);
            wsclient.EnableAutoSendPing = false;
            wsclient.Opened += OnOpen;
            wsclient.MessageReceived += OnMessage;
            wsclient.Error += OnError;
            wsclient.Closed += OnClosed;

            this.websocketType = websocketType;
            this.isKeepAliveOnConnectionAlive = isKeepAliveOnConnectionAlive;

            serializerSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
            };
            // Both timers are created stopped; only Open starts them, once the socket reports
            // Open.
            connectionHealthTimer = new Timer(OnConnectionHealthTimer, null, Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
            keepAliveTimer = new Timer(OnKeepAliveTimer, null, Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan); ;
            RoundTripStopwatch = new Stopwatch();
            queueLocker = new object();

            processor = new ActionBufferedProcessor();

            subscribed = new Dictionary<string, List<string>>();
            unsubscribed = new Dictionary<string, List<string>>();

            switch (this.websocketType)
            {
                case GateIOWebsocketType.Spot:
                    {
                        wsPingChannel = Constants.KeepAlivePingChannel;
                        wsPongChannel = Constants.KeepAlivePongChannel;
                        break;
                    }
                case GateIOWebsocketType.Futures:
                    {
                        wsPingChannel = Constants.KeepAlivePingChannelFutures;
                        wsPongChannel = Constants.KeepAlivePongChannelFutures;
                        break;
                    }
            }
        }

        /// <summary>
        /// Starts the connection and blocks the calling thread, polling every 100 ms, until the
        /// socket is open, the token is cancelled or 60 seconds pass. message is set only on the
        /// 60-second timeout and stays null on cancellation. The method returns true in every case,
        /// so callers read State to learn whether the connection came up.
        /// </summary>
        internal bool Open(System.Threading.CancellationToken token, out string message)
        {
            message = null;
            wsclient.Open();

            var waitToConnectionTokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(60));           // timeout 60s
            while (!token.IsCancellationRequested && !waitToConnectionTokenSource.IsCancellationRequested && wsclient.State != WebSocketState.Open)
            {
                Thread.Sleep(100);
            }

            if (waitToConnectionTokenSource.IsCancellationRequested)
                message = Messages.TIMEOUT_ON_CONNECTION;
            waitToConnectionTokenSource.Dispose();

            // Timers start only on a live connection: the flush timer fires at once and then every
            // second, the ping timer at once and then every 25 seconds.
            if (wsclient.State == WebSocketState.Open)
            {
                if (isKeepAliveOnConnectionAlive)
                    connectionHealthTimer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(1));

                keepAliveTimer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(25));    // we should send the ping frame once in every 30 seconds or less (per official docs)
            }
            return true;
        }

        /// <summary>
        /// Stops both timers first so no flush or ping fires on a closing socket, then detaches the
        /// handlers and discards any requests still queued.
        /// </summary>
        internal void Close()
        {
            connectionHealthTimer?.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
            keepAliveTimer?.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan);
            if (wsclient != null)
            {
                wsclient.Close();
                wsclient.Opened -= OnOpen;
                wsclient.MessageReceived -= OnMessage;
                wsclient.Error -= OnError;
                wsclient.Closed -= OnClosed;
            }

            subscribed.Clear();
            unsubscribed.Clear();
        }

        /// <summary>
        /// Drains both queues under queueLocker, turning each channel into one request that carries
        /// all its queued payloads. For example, Subscribe("BTC_USDT","spot.trades") and
        /// Subscribe("ETH_USDT","spot.trades") within one second give a single spot.trades request
        /// with both payloads. Subscribes go out before unsubscribes. Sending happens while the
        /// lock is held, so Subscribe and Unsubscribe calls wait for it.
        /// </summary>
        private void OnConnectionHealthTimer(object state)
        {
            lock (queueLocker)
            {
                if (subscribed.Count > 0)
                {
                    // ToList takes a snapshot because entries are removed from the dictionary
                    // inside the loop; a channel with an empty list is removed without sending
                    // anything.
                    foreach(var subscribe in subscribed.ToList())
                    {
                        WebsocketRequest request = null;
                        if (subscribe.Value.Count > 0)
                        {
                            request = new WebsocketRequest()
                            {
                                Channel = subscribe.Key,
                                Playload = subscribe.Value.ToArray(),
                                Time = DateTime.UtcNow.ToUnixSeconds()
                            };
                        }
                        subscribed.Remove(subscribe.Key);
                        if (request != null)
                            Send(request);
                    }
                }

                if (unsubscribed.Count > 0)
                {
                    foreach (var unsubscribe in unsubscribed.ToList())
                    {
                        WebsocketUnsubscribe request = null;
                        if (unsubscribe.Value.Count > 0)
                        {
                            request = new WebsocketUnsubscribe()
                            {
                                Channel = unsubscribe.Key,
                                Playload = unsubscribe.Value.ToArray(),
                                Time = DateTime.UtcNow.ToUnixSeconds()
                            };
                        }
                        unsubscribed.Remove(unsubscribe.Key);
                        if (request != null)
                            Send(request);
                    }
                    return;
                }
            }
        }

        /// <summary>
        /// Only logs the close; the timers keep running until Close is called.
        /// </summary>
        void OnClosed(object sender, EventArgs e)
        {
            Core.Instance.Loggers.Log(Messages.WEBSOCKET_CLOSED, LoggingLevel.System);
        }

        void OnError(object sender, SuperSocket.ClientEngine.ErrorEventArgs e)
        {
            Core.Instance.Loggers.Log(Messages.WEBSOCKET_ERROR_MSG + e.Exception.Message, LoggingLevel.System);
        }

        /// <summary>
        /// Handle inbound messages.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        void OnMessage(object sender, MessageReceivedEventArgs eventArgs)
        {
            // A message that is not valid JSON, lacks the event token, or makes a poll handler
            // throw is logged and dropped instead of escaping to the socket library.
            try
            {
                // try to parse message
                var json = JObject.Parse(eventArgs.Message);

                // Check if it is a pong message
                var eventValue = json.SelectToken(Constants.EventParam).ToString();
                // A pong counts only while a ping is outstanding; a pong that arrives while the
                // stopwatch is stopped falls through to poll like any other message.
                if (RoundTripStopwatch.IsRunning && eventValue == wsPongChannel)  
                    RoundTripStopwatch.Stop();
                else
                    // Trigger the message received event
                    poll?.Invoke(json, websocketType);
            }
            catch (Exception ex) // it is better to drop the message silently rather than get the lient to crash
            {
                // log it out
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, "CreateMessageFailed");
            }
        }

        void OnOpen(object sender, EventArgs e)
        {
            Core.Instance.Loggers.Log(Messages.WEBSOCKET_OPEN, LoggingLevel.System);
        }

        /// <summary>
        /// Serializes with Newtonsoft's default settings and sends the result as a text frame;
        /// called both from caller threads and from the timer callbacks.
        /// </summary>
        internal void Send(object message)
        {
            var serializedMessage = JsonConvert.SerializeObject(message);
            wsclient.Send(serializedMessage);
        }

        /// <summary>
        /// Only queues the pair, so the request goes out on the next health-timer tick; repeated
        /// calls for the same pair keep a single entry.
        /// </summary>
        internal void Unsubscribe(string payload, string channel)
        {
            lock (queueLocker)
            {
                if (!unsubscribed.TryGetValue(channel, out List<string> listUnsubscribe))
                    unsubscribed[channel] = listUnsubscribe = new List<string>(); // allocate memory only when a new channel is added

                if (!listUnsubscribe.Contains(payload)) // Do not add the same payload for the channel twice
                    listUnsubscribe.Add(payload);
            }
        }

        /// <summary>
        /// A subscribe that matches a still-queued unsubscribe cancels it. So Unsubscribe then
        /// Subscribe of "BTC_USDT" on one channel within a tick sends nothing and leaves the
        /// existing subscription alone. Otherwise the pair is queued once for the next tick.
        /// </summary>
        internal void Subscribe(string payload, string channel)
        {
            lock (queueLocker)
            {
                if (unsubscribed.TryGetValue(channel, out List<string> listUnsubscribe) && listUnsubscribe.Remove(payload))
                {
                    if (listUnsubscribe.Count == 0)
                        unsubscribed.Remove(channel);
                }
                else
                {
                    if (!subscribed.TryGetValue(channel, out List<string> list))
                        subscribed[channel] = list = new List<string>();

                    if (!list.Contains(payload))
                        list.Add(payload);
                }
            }
        }

        /// <summary>
        /// Sends a subscribe request at once, bypassing the queues, with the user id as the first
        /// payload item. For the spot and futures user-trade channels, two further fixed items
        /// follow it.
        /// </summary>
        internal void Ordering(string userId, string channel)
        {
            var listPlayload = new List<string> { userId };
            if (channel == Constants.SpotUserTradeChannel)
            {
                listPlayload.Add(Constants.GateIOAllInstrument);
                listPlayload.Add(Constants.GateIOUSDTAssetPair);
            }
            if (channel == Constants.FuturesUserTradeChannel)
            {
                listPlayload.Add(Constants.GateIOAllInstrument);
                listPlayload.Add(Constants.GateIOBTCInstrument);
            }

            var request = new WebsocketRequest()
            {
                Channel = channel,
                Playload = listPlayload.ToArray(),
                Time = DateTime.UtcNow.ToUnixSeconds()
            };
            Send(request);
        }

        /// <summary>
        /// Unsubscribe counterpart of Ordering, sent at once with the payload list built the same
        /// way for the same channel.
        /// </summary>
        internal void Disordering(string userId, string channel)
        {
            var listPlayload = new List<string> { userId };
            if (channel == Constants.SpotUserTradeChannel)
            {
                listPlayload.Add(Constants.GateIOAllInstrument);
                listPlayload.Add(Constants.GateIOUSDTAssetPair);
            }
            if (channel == Constants.FuturesUserTradeChannel)
            {
                listPlayload.Add(Constants.GateIOAllInstrument);
                listPlayload.Add(Constants.GateIOBTCInstrument);
            }

            var request = new WebsocketUnsubscribe()
            {
                Channel = channel,
                Playload = listPlayload.ToArray(),
                Time = DateTime.UtcNow.ToUnixSeconds()
            };
            Send(request);
        }

        /// <summary>
        /// Restarts the stopwatch before sending, so RoundTripTime measures from this ping to its
        /// pong; if an earlier pong never came, its wait is discarded.
        /// </summary>
        void OnKeepAliveTimer(object state)
        {
            RoundTripStopwatch.Restart();
            var message = new WebsocketPingRequest { Channel = wsPingChannel, Time = DateTime.UtcNow.ToUnixSeconds() };
            Send(message);
        }
    }
}
