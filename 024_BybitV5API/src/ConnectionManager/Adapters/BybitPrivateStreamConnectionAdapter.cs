/*
 * Handles a Bybit private stream. Pushes for positions, executions, orders and wallet balances are
 * deserialized into typed trading responses, and SendRequest sends a request and blocks until an
 * operation reply comes back. Every push is tagged with the API key as its topic, so listeners
 * tell private data apart by key rather than by stream name. Replies reach the waiter as raw
 * JsonDocument objects and SendRequest returns them without typed deserialization.
 */
using BybitV5API.API;
using BybitV5API.API.Models;
using BybitV5API.API.Requests;
using BybitV5API.API.Responses;
using Mitano.Utilities.ResponseWaiter;
using StreamConnectionManager.Models;
using System;
using System.Text.Json;
using System.Threading;

namespace BybitV5API.ConnectionManager.Adapters
{
    internal class BybitPrivateStreamConnectionAdapter : BybitBaseStreamConnectionAdapter
    {
        /// <summary>
        /// Used as the Topic of every StreamMetadata this adapter creates, whatever the stream.
        /// </summary>
        private readonly string apiKey;

        private readonly ResponseWaiter<string> responseWaiter;

        public BybitPrivateStreamConnectionAdapter(JsonSerializerOptions jsonSerializerOptions, bool allowBiteSerialization, string apiKey) : base(jsonSerializerOptions, allowBiteSerialization)
        {
            this.apiKey = apiKey;

            // The waiter is constructed with a 30-second span; SendRequest waits on it and
            // OnProcessOperationMessage feeds it replies through CheckResponse under the same
            // empty key.
            this.responseWaiter = new ResponseWaiter<string>(TimeSpan.FromSeconds(30));
        }

        /// <summary>
        /// All requests share the empty key, so the lock allows only one request in flight; any
        /// operation reply other than ping or pong then counts as its answer.
        /// </summary>
        public override object SendRequest(object message, CancellationToken token)
        {
            // Only BybitWebSocketRequest objects are sent; anything else returns null without
            // touching the connection.
            if (message is not BybitWebSocketRequest)
                return null;

            lock (this)
            {
                responseWaiter.WaitResponseAfter<JsonDocument>(
                    () => SendMessage(message, token),
                    string.Empty,
                    out var document,
                    token
                );

                return document;
            }
        }

        protected override bool OnProcessOperationMessage(string operation, JsonDocument jsonDocument, out StreamMetadata streamMetadata, out object message)
        {
            // The base always returns false, so every operation message except ping and pong is
            // passed to the waiter, and all are reported as parsed.
            bool isParsed = base.OnProcessOperationMessage(operation, jsonDocument, out streamMetadata, out message);

            if (isParsed == false)
            {
                if (operation != "ping" && operation != "pong")
                    responseWaiter.CheckResponse(string.Empty, jsonDocument);
                // The out values stay as the base left them, null, so operation frames come back
                // as parsed with no stream or message.
                isParsed = true;
            }

            return isParsed;
        }

        protected override bool OnProcessTopicMessage(string stream, JsonDocument jsonDocument, out StreamMetadata streamMetadata, out object message)
        {
            message = null;

            // The metadata is created before the switch, so it is returned even when the stream
            // matches no private topic and the result is false.
            streamMetadata = new StreamMetadata
            {
                Name = stream,
                Topic = this.apiKey
            };

            // Compares the whole stream name with the private topic names, so "order" is handled
            // but a name with any added suffix is not.
            switch (stream)
            {
                case BybitTradingTopicType.POSITION:
                    message = JsonSerializer.Deserialize<BybitWebSocketTradingDataResponse<BybitPosition[]>>(jsonDocument, jsonSerializerOptions);
                    break;
                case BybitTradingTopicType.EXECUTION:
                    message = JsonSerializer.Deserialize<BybitWebSocketTradingDataResponse<BybitExecution[]>>(jsonDocument, jsonSerializerOptions);
                    break;
                case BybitTradingTopicType.ORDER:
                    message = JsonSerializer.Deserialize<BybitWebSocketTradingDataResponse<BybitOrder[]>>(jsonDocument, jsonSerializerOptions);
                    break;
                case BybitTradingTopicType.WALLET:
                    message = JsonSerializer.Deserialize<BybitWebSocketTradingDataResponse<BybitWalletBalance[]>>(jsonDocument, jsonSerializerOptions);
                    break;
            }

            return message != null;
        }
    }
}
