/*
 * Streams Poloniex market data over one WebSocket, turning subscribe and unsubscribe requests into
 * JSON commands and routing each incoming message to a per-ticker channel. Subscribe and
 * Unsubscribe update PoloniexSubscriptionCache and a map of channels keyed by ticker id, sending a
 * command only when the cache call returns true. Incoming text passes through ProcessMessage to
 * the matching channel, whose Level1, trade and order-book events this client raises again as its
 * own. Connect must run before any command is sent. Reconnect rebuilds the socket and replays the
 * saved subscriptions once it opens.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PoloniexVendor.PoloniexAPI.Models;
using PoloniexVendor.PoloniexAPI.Utilities;
using TradingPlatform.BusinessLayer;
using WebSocket4Net;

namespace PoloniexVendor.PoloniexAPI.Classes
{
    internal class PoloniexWebSocketClient
    {
        /// <summary>
        /// Replaced on each Connect call, so every send and close goes through whichever socket was
        /// created last.
        /// </summary>
        private WebSocket webSocket;

        /// <summary>
        /// Set by Reconnect and taken by WebSocket_Opened, so only the first open after a reconnect
        /// replays subscriptions.
        /// </summary>
        private Action resubscribeOnOpen;

        public bool IsConnected
        {
            get
            {
                // Read into a local once so a concurrent Connect cannot swap the socket between
                // the null check and the state check.
                var temp = webSocket;
                return temp != null && temp.State == WebSocketState.Open;
            }
        }

        private PoloniexSubscriptionCache subscriptionCache;

        public PoloniexSubscriptionCache SubscriptionCache
        {
            get
            {
                return subscriptionCache;
            }
            private set
            {
                subscriptionCache = value;
            }
        }

        /// <summary>
        /// Keyed by ticker id, and ProcessMessage matches the first JSON element of each incoming
        /// message against these same keys.
        /// </summary>
        private ConcurrentDictionary<int, PoloniexTickerChannel> channels;

        private const string WebSocketUrl = "wss://api2.poloniex.com";

        /// <summary>
        /// Address the socket opens; a setting points it at another server.
        /// </summary>
        internal static string ConnectUrl = global::a.aw.내();

        public event Action Connected;

        public event Action<Exception> ErrorOccurred;

        public event Action Disconnected;

        public event Action<PoloniexLevel1> NewLevel1;

        public event Action<PoloniexTrade> NewTrade;

        public event Action<PoloniexOrderBook> NewOrderBook;

        public PoloniexWebSocketClient()
        {
            SubscriptionCache = new PoloniexSubscriptionCache();
            channels = new ConcurrentDictionary<int, PoloniexTickerChannel>();
        }

        private void WebSocket_Opened(object sender, EventArgs e)
        {
            // Interlocked.Exchange takes and clears the pending action atomically, so it runs at
            // most once even if Opened fires again. Subscriptions are re-sent before Connected
            // listeners hear of the open.
            var resubscribe = System.Threading.Interlocked.Exchange(ref resubscribeOnOpen, null);
            resubscribe?.Invoke();
            OnConnected();
        }

        private void WebSocket_MessageReceived(object sender, MessageReceivedEventArgs e)
        {
            ProcessMessage(e.Message);
        }

        private void WebSocket_Error(object sender, SuperSocket.ClientEngine.ErrorEventArgs e)
        {
            OnError(e.Exception);
            // Only an error whose message matches this exact string triggers a reconnect. The
            // one-second sleep blocks the thread that delivered the error.
            if (e.Exception.Message == global::a.aw.낹())
            {
                System.Threading.Thread.Sleep(1000);
                Reconnect();
            }
        }

        private void WebSocket_Closed(object sender, EventArgs e)
        {
            OnDisconnected();
        }

        public void Connect()
        {
            // A fresh socket is built on ConnectUrl and allows TLS 1.0, 1.1 and 1.2. Handlers are
            // attached before Open so the Opened event cannot be missed.
            webSocket = new WebSocket(ConnectUrl, global::a.aw.낯(), null, null, global::a.aw.낯(), global::a.aw.낯(), WebSocketVersion.None, null, System.Security.Authentication.SslProtocols.Tls | System.Security.Authentication.SslProtocols.Tls11 | System.Security.Authentication.SslProtocols.Tls12);
            webSocket.Opened += WebSocket_Opened;
            webSocket.MessageReceived += WebSocket_MessageReceived;
            webSocket.Error += WebSocket_Error;
            webSocket.Closed += WebSocket_Closed;
            webSocket.Open();
        }

        private void Reconnect()
        {
            // Copied before Disconnect, which clears SubscriptionCache.
            var cacheTickerByType = System.Linq.Enumerable.ToDictionary(SubscriptionCache.CacheTickerByType, p => p.Key, p => new List<PoloniexTicker>(p.Value));
            Disconnect();
            // The subscriptions are re-issued once the new socket reports that it is open.
            resubscribeOnOpen = () =>
            {
                foreach (var pair in cacheTickerByType)
                {
                    foreach (var subscribedInstrument in pair.Value)
                    {
                        Subscribe(subscribedInstrument, pair.Key);
                    }
                }
            };
            // The replay is not sent here because the new socket is not open yet. It waits for the
            // Opened event instead.
            Connect();
        }

        public void Disconnect()
        {
            // Close is attempted only on an open socket, but the cache and channel map are cleared
            // in every case, so later Subscribe calls start from empty state.
            if (webSocket.State == WebSocketState.Open)
            {
                webSocket.Close(global::a.aw.낪());
            }
            SubscriptionCache.Clear();
            channels.Clear();
        }

        public void Subscribe(PoloniexTicker ticker, PoloniexSubscriptionType subscriptionType)
        {
            PoloniexTickerChannel channel;
            // When the cache returns true a new channel is built. Otherwise the existing channel
            // just gains the extra subscription type and nothing is sent.
            if (SubscriptionCache.AppendReference(ticker, subscriptionType))
            {
                channel = new PoloniexTickerChannel(ticker);
                channel.AddSubscriptionType(subscriptionType);
                channel.NewLevel1 += Channel_NewLevel1;
                channel.NewTrade += Channel_NewTrade;
                channel.NewOrderBook += Channel_NewOrderBook;
                // The subscribe command goes out only if no channel for this ticker id was already
                // stored.
                if (channels.TryAdd(ticker.Id, channel))
                {
                    this.SendCommand<PoloniexSubscribeCommand>(ticker.PoloniexSymbol);
                }
            }
            else
            {
                if (channels.TryGetValue(ticker.Id, out channel))
                {
                    channel.AddSubscriptionType(subscriptionType);
                }
            }
        }

        public void Unsubscribe(PoloniexTicker ticker, PoloniexSubscriptionType subscriptionType)
        {
            PoloniexTickerChannel channel;
            // On true, the channel is dropped and its handlers detached so its events stop
            // reaching this client. The unsubscribe command is sent even if no channel was found.
            if (SubscriptionCache.StripReference(ticker, subscriptionType))
            {
                if (channels.TryRemove(ticker.Id, out channel))
                {
                    channel.NewLevel1 -= Channel_NewLevel1;
                    channel.NewTrade -= Channel_NewTrade;
                    channel.NewOrderBook -= Channel_NewOrderBook;
                }
                this.SendCommand<PoloniexUnsubscribeCommand>(ticker.PoloniexSymbol);
            }
            else
            {
                if (channels.TryGetValue(ticker.Id, out channel))
                {
                    channel.RemoveSubscriptionType(subscriptionType);
                }
            }
        }

        public bool TryGetLastLevel1(PoloniexTicker ticker, out PoloniexLevel1 level1)
        {
            level1 = null;
            PoloniexTickerChannel channel;
            // Returns true whenever a channel exists for the ticker, passing on whatever
            // LastLevel1 that channel holds at that moment.
            if (channels.TryGetValue(ticker.Id, out channel))
            {
                level1 = channel.LastLevel1;
                return true;
            }
            return false;
        }

        private void ProcessMessage(string message)
        {
            try
            {
                // The first element of the parsed container is taken as the channel id. Messages
                // with id 1010 are dropped, as are ids with no stored channel.
                var jContainer = JsonConvert.DeserializeObject<JContainer>(message);
                int channelId = jContainer[0].Value<int>();
                if (channelId == 1010)
                {
                    return;
                }
                if (channels.TryGetValue(channelId, out var temp))
                {
                    temp.ProcessMessage(jContainer);
                }
            }
            catch (Exception e)
            {
                // Parse and routing errors are logged and swallowed, so a bad frame does not
                // propagate into the socket's event handler.
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Builds the command with its parameterless constructor, serializes it with Json.NET, logs
        /// its name and argument with the UTC time, and then sends it. Failures are only logged, so
        /// callers cannot tell whether the send succeeded.
        /// </summary>
        private void SendCommand<TCommand>(string argument) where TCommand : PoloniexCommand, new()
        {
            var temp = new TCommand();
            temp.Argument = argument;
            try
            {
                string text = JsonConvert.SerializeObject(temp);
                PoloniexAPIUtilities.LogMessage(global::a.aw.낱(), DateTime.UtcNow, temp.Name, temp.Argument);
                webSocket.Send(text);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Channel handlers only forward to the client's own events, so consumers attach once here
        /// rather than to each channel.
        /// </summary>
        private void Channel_NewLevel1(PoloniexLevel1 level1)
        {
            OnNewLevel1(level1);
        }

        private void Channel_NewTrade(PoloniexTrade trade)
        {
            OnNewTrade(trade);
        }

        private void Channel_NewOrderBook(PoloniexOrderBook orderBook)
        {
            OnNewOrderBook(orderBook);
        }

        /// <summary>
        /// Each raiser uses null-conditional invocation, so raising an event with no listeners does
        /// nothing.
        /// </summary>
        private void OnConnected()
        {
            Connected?.Invoke();
        }

        private void OnError(Exception exception)
        {
            ErrorOccurred?.Invoke(exception);
        }

        private void OnDisconnected()
        {
            Disconnected?.Invoke();
        }

        private void OnNewLevel1(PoloniexLevel1 level1)
        {
            NewLevel1?.Invoke(level1);
        }

        private void OnNewTrade(PoloniexTrade trade)
        {
            NewTrade?.Invoke(trade);
        }

        private void OnNewOrderBook(PoloniexOrderBook orderBook)
        {
            NewOrderBook?.Invoke(orderBook);
        }
    }
}
