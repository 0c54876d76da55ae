/*
 * Wraps one websocket connection and turns incoming frames into `OnMessage` callbacks. Server
 * heartbeats are answered at once on the receive thread. Every other message is parsed and queued
 * on `MessagePool`, which the open and close handlers start and stop. `Subscribe` and
 * `Unsubscribe` only fill pending lists under `sendLockObj`. A 500 ms timer, started when the
 * socket opens, then drains those lists into batched requests, so channels requested before the
 * connection opens are sent after it opens. `Connect(CancellationToken, out string)` blocks until
 * the socket opens, is cancelled or times out.
 */
using CryptoComVendor.API.Entities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using CryptoComVendor.API.Enums;
using System;
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using WebSocket4Net;
using ErrorEventArgs = SuperSocket.ClientEngine.ErrorEventArgs;
using SuperSocket.ClientEngine;

namespace CryptoComVendor.API.Connection
{
    internal class CryptoComWebsocket
    {
        public bool IsConnected => WebSocket.State == WebSocketState.Open;

        public bool IsClosed => WebSocket.State == WebSocketState.Closed;

        public event Action<string, JObject> OnMessage;

        private readonly string link;
        protected readonly WebSocket WebSocket;
        /// <summary>
        /// Its callback is the queue-flushing `OnHeartBeat(object)`, not the heartbeat reply.
        /// </summary>
        private readonly Timer connectionTimer;
        /// <summary>
        /// Runs the `OnMessage` invocations in push order, off the socket's receive thread.
        /// </summary>
        protected readonly ActionBufferedProcessor MessagePool;
        /// <summary>
        /// Channels waiting to be sent; they are only touched inside `sendLockObj`.
        /// </summary>
        private readonly List<string> publicSubscribeQueue;
        private readonly List<string> publicUnsubscribeQueue;
        private readonly object sendLockObj = new object();

        public CryptoComWebsocket(string link)
        {
            this.link = link;
            // Allows TLS 1.0, 1.1 and 1.2. Auto-ping is off, so this class sends no keep-alive
            // traffic of its own beyond the heartbeat replies.
            this.WebSocket = new WebSocket(link, Helpers.String.Empty, null, null, Helpers.String.Empty, Helpers.String.Empty, WebSocketVersion.None, null, System.Security.Authentication.SslProtocols.Tls | System.Security.Authentication.SslProtocols.Tls11 | System.Security.Authentication.SslProtocols.Tls12)
            {
                EnableAutoSendPing = false,
            };

            // The timer is created disabled (due time and period both -1) and stays idle until
            // `OnWebSocketOpen` starts it.
            this.connectionTimer = new System.Threading.Timer(this.OnHeartBeat, null, -1, -1);

            this.publicSubscribeQueue = new List<string>();
            this.publicUnsubscribeQueue = new List<string>();

            WebSocket.Opened += this.OnWebSocketOpen;
            this.WebSocket.MessageReceived += this.OnWebSocketMessage;
            this.WebSocket.Error += this.OnWebSocketError;
            this.WebSocket.Closed += this.OnWebSocketClosed;

            this.MessagePool = new ActionBufferedProcessor();
        }

        /// <summary>
        /// Polls the socket state every 100 ms for up to 60 seconds. `message` is set only on
        /// timeout; on cancellation it stays null and the result is simply `IsConnected`.
        /// </summary>
        internal bool Connect(CancellationToken cancel, out string message)
        {
            message = null;
            this.Connect();

            using (CancellationTokenSource timeout = new CancellationTokenSource(TimeSpan.FromSeconds(60)))
            {
                while (!cancel.IsCancellationRequested && !timeout.IsCancellationRequested && this.WebSocket.State != WebSocketState.Open)
                {
                    Thread.Sleep(100);
                }

                if (timeout.IsCancellationRequested)
                {
                    message = Constants.CannotConnectMessage;
                }
            }

            return this.IsConnected;
        }

        internal void Connect()
        {
            this.WebSocket.Open();
        }

        /// <summary>
        /// Stops the timer and the message pool and detaches every handler, so this instance cannot
        /// be reopened afterwards.
        /// </summary>
        internal void Close()
        {
            this.MessagePool?.Stop();

            if (this.WebSocket != null)
            {
                if (this.WebSocket.State == WebSocketState.Open || this.WebSocket.State == WebSocketState.Connecting)
                {
                    this.WebSocket.Close();
                }

                this.connectionTimer.Change(-1, -1);
                this.MessagePool.Stop();

                this.WebSocket.Opened -= this.OnWebSocketOpen;
                this.WebSocket.MessageReceived -= this.OnWebSocketMessage;
                this.WebSocket.Error -= this.OnWebSocketError;
                this.WebSocket.Closed -= this.OnWebSocketClosed;
            }
        }

        /// <summary>
        /// Stops queue flushing and message dispatch, but leaves the handlers attached, so a later
        /// `Connect` can restart both through `OnWebSocketOpen`.
        /// </summary>
        private void OnWebSocketClosed(object sender, EventArgs e)
        {
            this.connectionTimer.Change(-1, -1);
            this.MessagePool.Stop();
        }

        private void OnWebSocketError(object sender, ErrorEventArgs e)
        {
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log($"{Constants.WebSocketErrorMessage}{this.link}{Constants.DashSeparator}{e.Exception.Message}", LoggingLevel.Error);
        }

        private void OnWebSocketMessage(object sender, MessageReceivedEventArgs e)
        {
            try
            {
                JObject obj = JObject.Parse(e.Message);
                string method = obj.SelectToken(Constants.MethodKey)?.ToString();

                // Heartbeats skip the pool and are never raised through `OnMessage`. A heartbeat
                // without an "id" token throws, and the catch below logs it.
                if (method == Constants.HeartbeatMethodKey)
                {
                    this.OnHeartBeat(obj.SelectToken("id").Value<long>());
                    return;
                }

                // The closure captures `method` and `obj`, so each queued call sees its own
                // message.
                this.MessagePool.Push(() => this.OnMessage?.Invoke(method, obj));
            }
            catch (Exception ex)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Critical, Constants.OnMessageMethodName);
            }
        }

        /// <summary>
        /// The pool is started before the timer, so responses to the first batched subscribe
        /// already have a running consumer.
        /// </summary>
        private void OnWebSocketOpen(object sender, EventArgs e)
        {
            this.MessagePool.Start();
            this.connectionTimer.Change(TimeSpan.Zero, TimeSpan.FromMilliseconds(500));
        }

        /// <summary>
        /// Runs on each timer tick. It sends at most one request per tick, and subscribes take
        /// priority, so unsubscribes go out only once the subscribe list is empty. For example, 95
        /// queued channels go out as 40, 40 and 15 over three ticks.
        /// </summary>
        private void OnHeartBeat(object state)
        {
            if (!this.IsConnected)
            {
                return;
            }

            lock (this.sendLockObj)
            {
                if (this.publicSubscribeQueue.Count > 0)
                {
                    var subscribeList = new List<string>();

                    for (int i = 0; i < 40; i++)
                    {
                        if (this.publicSubscribeQueue.Count == 0)
                            break;

                        var ch = this.publicSubscribeQueue[0];
                        subscribeList.Add(ch);
                        // `Remove` takes out the first equal entry, which is index 0, so order is
                        // kept. `Subscribe` and `Unsubscribe` avoid duplicates, so no second copy
                        // is left behind.
                        this.publicSubscribeQueue.Remove(ch);
                    }

                    var subscribeReq = new WsRequest<WsParams>
                    {
                        Method = Constants.WsSubscribeMethodName,
                        Params = new WsParams { Channels = subscribeList.ToArray() }
                    };

                    this.Send(JsonConvert.SerializeObject(subscribeReq));
                }
                else if (this.publicUnsubscribeQueue.Count > 0)
                {
                    var unSubscribeList = new List<string>();

                    for (int i = 0; i < 40; i++)
                    {
                        if (this.publicUnsubscribeQueue.Count == 0)
                            break;

                        var ch = this.publicUnsubscribeQueue[0];
                        unSubscribeList.Add(ch);
                        this.publicUnsubscribeQueue.Remove(ch);
                    }

                    if (unSubscribeList.Count > 0)
                    {
                        var unSubscribeReq = new WsRequest<WsParams>
                        {
                            Method = Constants.WsUnsubscribeMethodName,
                            Params = new WsParams { Channels = unSubscribeList.ToArray() }
                        };

                        this.Send(JsonConvert.SerializeObject(unSubscribeReq));
                    }
                }
            }
        }

        internal void Send(string message)
        {
            this.WebSocket.Send(message);
        }

        /// <summary>
        /// A channel still waiting in the unsubscribe list just cancels that pending unsubscribe
        /// and sends nothing. Otherwise it is added once, even if requested again.
        /// </summary>
        internal void Subscribe(WsParams wsParams)
        {
            lock (this.sendLockObj)
            {
                foreach (var ch in wsParams.Channels)
                {
                    if (this.publicUnsubscribeQueue.Contains(ch))
                    {
                        this.publicUnsubscribeQueue.Remove(ch);
                    }
                    else if (!this.publicSubscribeQueue.Contains(ch))
                    {
                        this.publicSubscribeQueue.Add(ch);
                    }
                }
            }
        }

        /// <summary>
        /// Mirrors `Subscribe`: it cancels a pending subscribe or adds a single pending
        /// unsubscribe.
        /// </summary>
        internal void Unsubscribe(WsParams wsParams)
        {
            lock (this.sendLockObj)
            {
                foreach (var ch in wsParams.Channels)
                {
                    if (this.publicSubscribeQueue.Contains(ch))
                    {
                        this.publicSubscribeQueue.Remove(ch);
                    }
                    else if (!this.publicUnsubscribeQueue.Contains(ch))
                    {
                        this.publicUnsubscribeQueue.Add(ch);
                    }
                }
            }
        }

        /// <summary>
        /// Echoes the server's heartbeat id back with the response method. This send does not take
        /// `sendLockObj`.
        /// </summary>
        private void OnHeartBeat(long id)
        {
            this.Send(JsonConvert.SerializeObject(new WsHeartBeatResponse { Id = id, Method = Constants.HeartbeatResponseMethodKey }));
        }
    }
}
