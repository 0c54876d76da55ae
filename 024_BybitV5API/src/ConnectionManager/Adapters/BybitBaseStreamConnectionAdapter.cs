/*
 * Turns Bybit WebSocket text frames into stream messages and sends ping, subscribe and unsubscribe
 * requests for a stream connection manager. TryParseMessage reads each frame as a JsonDocument and
 * routes it by its op or topic property to two virtual hooks, which the market, private and
 * trading adapters override. Outgoing requests pass through SendMessage, which serializes with the
 * shared options and writes through StreamSender, so that property must be assigned before any
 * send. Ping and the operation hook share a manual-reset event that Ping clears and then waits on.
 */
using BybitV5API.API.Requests;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using System.Diagnostics;
using System.Linq;
using System.Text.Json;
using System.Threading;

namespace BybitV5API.ConnectionManager.Adapters
{
    internal abstract class BybitBaseStreamConnectionAdapter : IStreamConnectionAdapter
    {
        public IStreamSender StreamSender { get; set; }

        protected const string OP_PROPERTY = "op";
        protected const string TOPIC_PROPERTY = "topic";
        protected const string TIMESTAMP_PROPERTY = "ts";
        protected const string REQUEST_ID_PROPERTY = "req_id";

        protected const string PING = "ping";
        protected const string PONG = "pong";

        protected const string SUBSCRIBE = "subscribe";
        protected const string UNSUBSCRIBE = "unsubscribe";

        protected readonly JsonSerializerOptions jsonSerializerOptions;
        /// <summary>
        /// Chooses in SendMessage between sending UTF-8 bytes and sending a JSON string.
        /// </summary>
        private readonly bool allowBiteSerialization;

        /// <summary>
        /// Manual-reset, so once a reply sets it the event stays signalled until the next Ping
        /// resets it.
        /// </summary>
        private readonly ManualResetEvent pingResetEvent;

        public BybitBaseStreamConnectionAdapter(JsonSerializerOptions jsonSerializerOptions, bool allowBiteSerialization = true)
        {
            this.jsonSerializerOptions = jsonSerializerOptions;
            this.allowBiteSerialization = allowBiteSerialization;

            this.pingResetEvent = new ManualResetEvent(false);
        }

        /// <summary>
        /// Blocks the caller until a ping or pong message arrives and sets the event, until the
        /// token is cancelled, or for at most 10 seconds (the stream manager pings with no token);
        /// a ping left without its reply fails.
        /// </summary>
        public void Ping(CancellationToken token)
        {
            // Clearing first keeps a reply left over from an earlier ping from ending this wait at
            // once.
            pingResetEvent.Reset();
            SendMessage(new BybitWebSocketRequest { Op = PING }, token);
            if (WaitHandle.WaitAny(new WaitHandle[] { pingResetEvent, token.WaitHandle }, TimeSpan.FromSeconds(10)) == WaitHandle.WaitTimeout)
                throw new TimeoutException();
            // After the wait, this throws OperationCanceledException whenever the token was
            // cancelled, even if a reply also arrived.
            token.ThrowIfCancellationRequested();
        }

        /// <summary>
        /// All stream names go in one request; for example, streams named "publicTrade.BTCUSDT" and
        /// "tickers.ETHUSDT" give Args holding both names. The reply is not awaited and is only
        /// traced when the operation hook sees it.
        /// </summary>
        public void Subscribe(StreamMetadata[] streams, CancellationToken token)
        {
            var req = new BybitWebSocketRequest
            {
                Op = SUBSCRIBE,
                Args = streams.Select(s => s.Name).ToArray()
            };

            SendMessage(req, token);
        }

        public void Unsubscribe(StreamMetadata[] streams, CancellationToken token)
        {
            var req = new BybitWebSocketRequest
            {
                Op = UNSUBSCRIBE,
                Args = streams.Select(s => s.Name).ToArray()
            };

            SendMessage(req, token);
        }

        /// <summary>
        /// A frame with both op and topic is treated as an operation; a frame with neither returns
        /// false with both outputs null.
        /// </summary>
        public virtual bool TryParseMessage(string json, out StreamMetadata streamMetadata, out object message)
        {
            streamMetadata = null;
            message = null;

            // https://bybit-exchange.github.io/docs/v5/ws/connect
            var root = JsonSerializer.Deserialize<JsonDocument>(json, jsonSerializerOptions);

            // first, check op property for systems messages: https://www.bybit.com/en/announcement-info/websocket-response/
            if (root.RootElement.TryGetProperty(OP_PROPERTY, out var opElement))
                return OnProcessOperationMessage(opElement.GetString(), root, out streamMetadata, out message);

            // next, check WebSocket push data example:  https://www.bybit.com/en/announcement-info/websocket-push-data
            if (root.RootElement.TryGetProperty(TOPIC_PROPERTY, out var topicElement))
                return OnProcessTopicMessage(topicElement.GetString(), root, out streamMetadata, out message);

            return false;
        }

        protected virtual bool OnProcessTopicMessage(string stream, JsonDocument jsonDocument, out StreamMetadata streamMetadata, out object message)
        {
            streamMetadata = null;
            message = null;

            return false;
        }

        /// <summary>
        /// Returns false for every operation, so the base reports none of them as a parsed message;
        /// operation names other than these four fall through untouched.
        /// </summary>
        protected virtual bool OnProcessOperationMessage(string operation, JsonDocument jsonDocument, out StreamMetadata streamMetadata, out object message)
        {
            streamMetadata = null;
            message = null;

            switch (operation)
            {
                case PING:
                case PONG:
                    pingResetEvent.Set();
                    break;
                case SUBSCRIBE:
                {
                    Trace.WriteLine(jsonDocument.RootElement.ToString());

                    break;
                }
                case UNSUBSCRIBE:
                {
                    Trace.WriteLine(jsonDocument.RootElement.ToString());

                    break;
                }
            }

            return false;
        }

        /// <summary>
        /// Binary frames always yield false, so only text frames become messages.
        /// </summary>
        public bool TryParseMessage(byte[] date, out StreamMetadata streamMetadata, out object message)
        {
            streamMetadata = null;
            message = null;

            return false;
        }

        protected void SendMessage(object message, CancellationToken token)
        {
            if (allowBiteSerialization)
            {
                var buffer = JsonSerializer.SerializeToUtf8Bytes(message, jsonSerializerOptions);
                this.StreamSender.Send(buffer, token);
                return;
            }

            var json = JsonSerializer.Serialize(message, jsonSerializerOptions);
            this.StreamSender.Send(json, token);
        }

        /// <summary>
        /// The base has no request-reply handling and returns null; the private and trading
        /// adapters override it.
        /// </summary>
        public virtual object SendRequest(object message, CancellationToken token)
        {
            return null;
        }
    }
}
