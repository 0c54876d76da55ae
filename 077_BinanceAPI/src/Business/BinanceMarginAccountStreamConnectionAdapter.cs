/*
 * Handles margin user data, where a subscription is made by listen token rather than by signature.
 * It overrides both request hooks so that the base adapter's Subscribe and Unsubscribe send the
 * listenToken methods. Its own private PrepareRequest replaces the parent's for these calls, so no
 * timestamp or signature is added, and the inherited secret key plays no part in these requests.
 */
using System;
using System.Collections.Generic;
using BinanceAPI.Models.Streams;
using Newtonsoft.Json;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace BinanceAPI.Business;

public class BinanceMarginAccountStreamConnectionAdapter: BinanceAccountStreamConnectionAdapter
{
    public BinanceMarginAccountStreamConnectionAdapter(string connectorId, string secretKey, IDebugLogger logger, JsonSerializerSettings serializerSettings) : base(connectorId, secretKey, logger, serializerSettings)
    {
    }

    protected override BinanceStreamConnectorRequest PrepareSubscribeRequest(StreamMetadata[] streams)
    {
        return PrepareRequest(streams, "userDataStream.subscribe.listenToken");
    }

    protected override BinanceStreamConnectorRequest PrepareUnsubscribeRequest(StreamMetadata[] streams)
    {
        return PrepareRequest(streams, "userDataStream.unsubscribe.listenToken");
    }

    private BinanceStreamConnectorRequest PrepareRequest(StreamMetadata[] streams, string method)
    {
        if (streams.Length != 1)
            throw new InvalidOperationException("Only single stream is supported for account data stream");

        // The name of the single stream is sent as the listen token, exactly as given.
        var p = new Dictionary<string, string>
        {
            { "listenToken", streams[0].Name }
        };

        return new BinanceStreamConnectorRequest<Dictionary<string, string>>
        {
            Method = method,
            Params = p
        };
    }
}
