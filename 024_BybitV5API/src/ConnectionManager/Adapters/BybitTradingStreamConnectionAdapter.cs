/*
 * Handles a Bybit trading stream that carries order requests and their replies as text frames.
 * SendRequest sends a BybitWebSocketRequest and waits, through a waiter constructed with a
 * 15-second span, for the reply whose reqId equals the request's Id. TryParseMessage deserializes
 * operation replies and hands any that carry a request id to that waiter. It replaces the base
 * parsing entirely, so topic pushes are never decoded here.
 */
using BybitV5API.API.Requests;
using BybitV5API.API.Responses;
using Mitano.Utilities.ResponseWaiter;
using StreamConnectionManager.Models;
using System;
using System.Text.Json;
using System.Threading;

namespace BybitV5API.ConnectionManager.Adapters
{
    internal class BybitTradingStreamConnectionAdapter : BybitBaseStreamConnectionAdapter
    {
        private readonly ResponseWaiter<string> responseWaiter; 

        /// <summary>
        /// allowBiteSerialization is forced off, so every request goes out as a JSON string.
        /// </summary>
        public BybitTradingStreamConnectionAdapter(JsonSerializerOptions jsonSerializerOptions) : base(jsonSerializerOptions, allowBiteSerialization: false)
        {
            this.responseWaiter = new ResponseWaiter<string>(TimeSpan.FromSeconds(15));
        }

        public override object SendRequest(object message, CancellationToken token)
        {
            if (message is not BybitWebSocketRequest m)
                return null;

            object response = null;

            // A false result from the waiter leaves response null, so callers get null rather than
            // an exception.
            if (this.responseWaiter.WaitResponseAfter<BybitWebSocketResponse<BybitPlaceOrderResponse>>(() => SendMessage(message, token), m.Id, out var placeOrderResult, token))
                response = placeOrderResult;

            return response;
        }

        public override bool TryParseMessage(string json, out StreamMetadata streamMetadata, out object message)
        {
            streamMetadata = null;
            message = null;

            var root = JsonSerializer.Deserialize<JsonDocument>(json, jsonSerializerOptions);

            // https://bybit-exchange.github.io/docs/v5/ws/connect
            if (root.RootElement.TryGetProperty(OP_PROPERTY, out var opElement))
            {
                switch (opElement.GetString())
                {
                    case PING:
                    case PONG:
                    case SUBSCRIBE:
                    case UNSUBSCRIBE:
                        break;
                    default:
                        var wsResponse = JsonSerializer.Deserialize<BybitWebSocketResponse<BybitPlaceOrderResponse>>(json, jsonSerializerOptions);
                        message = wsResponse;
                        
                        // Replies without a reqId are still returned as the message but wake no
                        // waiting SendRequest.
                        if (!string.IsNullOrEmpty(wsResponse?.RequestId))
                            this.responseWaiter.CheckResponse(wsResponse.RequestId, wsResponse);

                        break;
                }
            }

            // Every frame reports true, including frames without an op, which come back with null
            // metadata and message.
            return true;
        }
    }
}
