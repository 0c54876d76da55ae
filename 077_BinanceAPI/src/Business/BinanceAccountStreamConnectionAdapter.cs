/*
 * Builds signed user-data subscribe and unsubscribe requests for the exchange's WebSocket API, and
 * unwraps the nested event object that those subscriptions push. The base adapter's Subscribe and
 * Unsubscribe call the two overridden hooks, and both hooks go through PrepareRequest.
 * PrepareRequest takes the API key from the single stream's name, adds a timestamp, and appends an
 * HMAC signature made with the secret key stored at construction. Incoming pushes reach
 * UnwrapEventContainer from the base TryParseMessage, which swaps in the inner payload so that the
 * base's event-type switch can read its "e" field.
 */
using System;
using System.Collections.Generic;
using BinanceAPI.Extensions;
using BinanceAPI.Models.Streams;
using BinanceAPI.QueryParams;
using Newtonsoft.Json;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace BinanceAPI.Business;

public class BinanceAccountStreamConnectionAdapter : BinanceStreamConnectionAdapter
{
    /// <summary>
    /// The exchange's WebSocket API address, where the signed user-data subscription is made.
    /// </summary>
    public const string BaseSpotUserWssEndpoint = "wss://ws-api.binance.com:443/ws-api/v3";

    /// <summary>
    /// Key used only to sign the parameters in PrepareRequest; it is not itself added to the
    /// request parameters.
    /// </summary>
    private readonly string secretKey;

    public BinanceAccountStreamConnectionAdapter(string connectorId, string secretKey, IDebugLogger logger, JsonSerializerSettings serializerSettings) : base(connectorId, logger, serializerSettings)
    {
        this.secretKey = secretKey;
    }

    protected override BinanceStreamConnectorRequest PrepareSubscribeRequest(StreamMetadata[] streams)
    {
        return PrepareRequest(streams, "userDataStream.subscribe.signature");
    }

    protected override BinanceStreamConnectorRequest PrepareUnsubscribeRequest(StreamMetadata[] streams)
    {
        return PrepareRequest(streams, "userDataStream.unsubscribe.signature");
    }

    private BinanceStreamConnectorRequest PrepareRequest(StreamMetadata[] streams, string method)
    {
        // One request carries one API key, so an empty array or more than one stream is rejected
        // before anything is signed.
        if (streams.Length != 1)
            throw new InvalidOperationException("Only single stream is supported for account data stream");
        var p = new Dictionary<string, string>
        {
            { "apiKey", streams[0].Name },
            { "timestamp", BinanceQueryParams.GetTimestampFunc.Invoke().ToString() }
        };
        // The signature covers only the apiKey and timestamp entries, because it is computed
        // before being added; for example, {apiKey=K, timestamp=T} is signed as its query-string
        // form and then gains a third entry, signature.
        var signature = BinanceSignatureHandler.CalculateSignature(this.secretKey, p.ToQueryString());
        p["signature"] = signature;
        return new BinanceStreamConnectorRequest<Dictionary<string, string>>
        {
            Method = method,
            Params = p
        };
    }

    /// <summary>
    /// Returns the JSON text that the caller deserializes, and replaces container so that the
    /// caller's "e" lookup sees the same inner object; frames that carry their own "e" go to the
    /// base, which returns json unchanged.
    /// </summary>
    protected override string UnwrapEventContainer(ref Newtonsoft.Json.Linq.JContainer container, string json)
    {
        // uses different mechanism with sub ("event") node instead of ("e") for userDataStream.event.* messages
        // ref: https://binance-docs.github.io/apidocs/websocket_api/#websocket-api-user-data-subscription
        
        if (container["e"] == null && container["event"] != null)
        {
            container = container["event"].ToObject<Newtonsoft.Json.Linq.JContainer>();
            return container.ToString();
        }

        return base.UnwrapEventContainer(ref container, json);
    }
}
