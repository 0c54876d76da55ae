/*
 * Base adapter that turns text frames from a stream connection into typed messages and sends JSON
 * requests over the same connection. ParseMessage routes each frame by its root properties. A
 * frame with the first property it checks is matched by that Int64 value, either to a pending
 * SendRequest waiter or to a recorded Subscribe request, and in the second case it becomes
 * snapshot data. Any other frame is read as a pushed update, with its channel taken from a nested
 * object. Subclasses supply ParseData for the stream type the metadata provider reports.
 * StreamSender must be set before anything is sent.
 */
using ExchangeConnectors;
using QuaroTro.API.Infrastructure;
using QuaroTro.API.Messages;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;

namespace 냂
{
    internal abstract class ExchangeMessageAdapter : IStreamConnectionAdapter
    {
        private const string HeartbeatMessage = "{}";
        private const char LineSeparator = '\n';
        private const string IdProperty = "id";
        private const string PushProperty = "push";
        private const string ChannelProperty = "channel";
        private const string PubProperty = "pub";
        private const string SubscribeProperty = "subscribe";
        protected readonly IStreamMetadataProvider brokerage;
        protected readonly JsonSerializerOptions jsonOptions;
        /// <summary>
        /// Pending SendRequest calls keyed by request Id. ParseMessage completes an entry when a
        /// matching reply arrives, and SendRequest removes it after waiting.
        /// </summary>
        protected readonly ConcurrentDictionary<long, ResponseWaiter<JsonDocument>> responseWaiters;
        /// <summary>
        /// Maps a Subscribe request's Id to its channel name, so a reply carrying that Id becomes
        /// snapshot data for the channel. It is created as a ConcurrentDictionary.
        /// </summary>
        protected readonly IDictionary<long, string> subscriptions;
        private IStreamSender streamSender;
        /// <summary>
        /// isSnapshot is true for replies matched through subscriptions and false for pushed
        /// updates. Leaving result null makes ParseMessage return false.
        /// </summary>
        protected abstract void ParseData(ref JsonElement data, string type, bool isSnapshot, out object result);
        public IStreamSender StreamSender { get => streamSender; set => streamSender = value; }
        public ExchangeMessageAdapter(JsonSerializerOptions jsonSerializerOptions, IStreamMetadataProvider Brokerage)
        {
            this.brokerage = Brokerage;
            this.jsonOptions = jsonSerializerOptions;
            this.subscriptions = new ConcurrentDictionary<long, string>();
            this.responseWaiters = new ConcurrentDictionary<long, ResponseWaiter<JsonDocument>>();
        }
        public void Subscribe(StreamMetadata[] streams, CancellationToken token)
        {
            foreach (var stream in streams)
            {
                var signal = new SubscriptionRequest { Subscribe = new ChannelPayload { Channel = stream.Name } };
                // Recorded before sending, so a reply that arrives at once can already find its
                // channel.
                this.subscriptions[signal.Id] = stream.Name;
                this.Send(signal, token);
            }
        }
        public void Unsubscribe(StreamMetadata[] streams, CancellationToken token)
        {
            foreach (var stream in streams)
            {

                var signal = new SubscriptionRequest { Unsubscribe = new ChannelPayload { Channel = stream.Name } };
                this.subscriptions.Remove(signal.Id);
                this.Send(signal, token);
            }
        }
        public bool TryParseMessage(string json, out StreamMetadata? streamMetadata, out object? message)
        {
            streamMetadata = null;
            message = null;
            // A frame matched here has already been sent back and is not parsed.
            if (TryReplyHeartbeat(json))
            {
                return false;
            }
            var span = json.AsSpan();
            // When several lines each parse, each one overwrites the out values. With two such
            // lines, only the second message is returned and the first is dropped.
            if (json.Contains(LineSeparator))
            {
                var parsed = false;
                foreach (var msg in span.EnumerateLines())
                {
                    // Only a line that parsed sets the out values, so the metadata and message
                    // returned always belong together, and the result is true if any line parsed.
                    if (ParseLine(msg, out var lineMetadata, out var lineMessage))
                    {
                        streamMetadata = lineMetadata;
                        message = lineMessage;
                        parsed = true;
                    }
                }
                return parsed;
            }
            return ParseMessage(ref span, out streamMetadata, out message);
        }
        private bool ParseLine(ReadOnlySpan<char> span, out StreamMetadata? streamMetadata, out object? message)
        {
            return ParseMessage(ref span, out streamMetadata, out message);
        }
        private bool ParseMessage(ref ReadOnlySpan<char> span, out StreamMetadata? streamMetadata, out object? message)
        {
            streamMetadata = null;
            message = null;
            // Malformed JSON throws here. A parsed document that matches no waiter, subscription
            // or channel returns false.
            var doc = JsonSerializer.Deserialize<JsonDocument>(span, jsonOptions);
            if (doc.RootElement.TryGetProperty(a.n.낕(), out var id))
            {
                // GetInt64 throws if this property is not an integer number.
                var value = id.GetInt64();
                if (responseWaiters.TryGetValue(value, out var responseWaiter))
                {
                    // The document goes to the waiter, and SendRequest returns it to its caller.
                    // The method returns true while streamMetadata and message stay null.
                    responseWaiter.Response = doc;
                    responseWaiter.isFinish = true;
                    return true;
                }
                if (subscriptions.TryGetValue(value, out var channel))
                {
                    if (brokerage.TryGetStreamMetadata(channel, out streamMetadata, out var type))
                    {
                        if (doc.RootElement.TryGetProperty(a.n.낢(), out var data))
                        {
                            ParseData(ref data, type, true, out message);
                        }
                    }
                }
            }
            else
            {
                // Each step must succeed: a nested object, a channel name the provider recognises,
                // and a data element. If any step fails, nothing is parsed and the method returns
                // false.
                if (doc.RootElement.TryGetProperty(a.n.낶(), out var columnNode) &&
                    columnNode.TryGetProperty(a.n.낾(), out var channel) && brokerage.TryGetStreamMetadata(channel.GetString(), out streamMetadata, out var type) &&
                    columnNode.TryGetProperty(a.n.낓(), out var data))
                {
                    ParseData(ref data, type, false, out message);
                }
            }
            // Both values must be set, so a known channel whose ParseData left result null still
            // returns false.
            return streamMetadata != null && message != null;
        }
        public bool TryParseMessage(byte[] date, out StreamMetadata? streamMetadata, out object? message)
        {
            streamMetadata = null;
            message = null;
            return false;
        }
        private bool TryReplyHeartbeat(string json)
        {
            // A frame equal to this value is sent back unchanged on the same connection.
            if (json.Equals(a.n.낻()))
            {
                this.Send(json, CancellationToken.None);
                return true;
            }
            return false;
        }
        /// <summary>
        /// Only WsRequest messages are sent, and anything else returns null. The waiter is
        /// registered before sending so that a fast reply finds it. It is removed after the wait in
        /// every outcome, so a later reply with the same Id no longer reaches it.
        /// </summary>
        public object? SendRequest(object message, CancellationToken token)
        {
            if (message is not WsRequest signal)
            {
                return null;
            }
            var responseWaiter = new TradingPlatform.BusinessLayer.Integration.ResponseWaiter<JsonDocument>(signal.Id);
            this.responseWaiters.TryAdd(signal.Id, responseWaiter);
            this.Send(signal, token);
            // Passes a ten-second timeout and the caller's token to the waiter.
            responseWaiter.WaitForResponse(TimeSpan.FromSeconds(10), token);
            this.responseWaiters.TryRemove(signal.Id, out _);
            return responseWaiter.Response;
        }
        private void Send(object signal, CancellationToken token)
        {
            // signal is typed as object, so System.Text.Json serializes its runtime type with
            // default options. jsonOptions is not applied to outgoing requests.
            this.Send(JsonSerializer.Serialize(signal), token);
        }
        private void Send(string signal, CancellationToken token)
        {
            this.StreamSender.Send(signal, token);
        }
        public void Ping(CancellationToken token)
        {

        }
    }
}
