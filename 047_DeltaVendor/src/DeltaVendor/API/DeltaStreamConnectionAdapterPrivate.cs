/*
 * Adapter for account-level streams. A subscription asks for every requested channel with the
 * single symbol "all", and each incoming message is labelled with its channel type as the stream
 * name and the API key as the topic. Position, order, margin and wallet-balance messages are
 * deserialized into typed responses. Any other typed message is stored in the one response waiter
 * that SendRequest blocks on, so every request/reply exchange depends on that shared waiter.
 */
using System.Collections.Generic;
using System.Text.Json;
using DeltaVendor.API.Requests;
using DeltaVendor.API.Responses;
using TradingPlatform.BusinessLayer.Integration;
using StreamConnectionManager.Models;
namespace DeltaVendor.API;

internal class DeltaStreamConnectionAdapterPrivate : DeltaStreamConnectionAdapter
{
    private const string Snapshot = "snapshot";
    private const string Action = "action";

    /// <summary>
    /// Becomes the Topic of every stream built by this adapter. It may be null, since the
    /// constructor accepts string?.
    /// </summary>
    private readonly string m_apiKey;
    /// <summary>
    /// Written by ParseDeltaSourceMessage and read by SendRequest. A reply reaches the caller only
    /// through this object.
    /// </summary>
    private readonly ResponseWaiter<JsonDocument> m_responseWaiter;

    public DeltaStreamConnectionAdapterPrivate(JsonSerializerOptions serializerOptions, string vendorName,
        string? apiKey) : base(serializerOptions, vendorName)
    {
        m_apiKey = apiKey;
        m_responseWaiter = new ResponseWaiter<JsonDocument>();
    }

    
    protected override bool ParseDeltaSourceMessage(JsonDocument jsonDocument, string type,
        out StreamMetadata? stream, out object? message)
    {
        message = null;
        string snapshot;
        // A missing "action" becomes the empty string. Only an action equal to "snapshot" holds
        // back parsing of positions and orders.
        if (jsonDocument.RootElement.TryGetProperty(Action, out JsonElement snapshotElement))
            snapshot = snapshotElement.GetString();
        else
            snapshot = string.Empty; ;

        // The stream is created for every type, so the return value depends only on whether a
        // message was set.
        stream = new StreamMetadata()
        {
            Name = type,
            Topic = m_apiKey,
        };

        switch (type)
        {
            case Channels.Positions:
                // A snapshot frame on this channel leaves message null and the method returns
                // false; only non-snapshot frames are deserialized. The orders case below follows
                // the same rule.
                if (!Snapshot.Equals(snapshot))
                    message = JsonSerializer.Deserialize<DeltaPositionResponse>(jsonDocument, m_serializerOptions);

                break;
            case Channels.Orders:
                if (!Snapshot.Equals(snapshot))
                    message = JsonSerializer.Deserialize<DeltaOrderResponse>(jsonDocument, m_serializerOptions);

                break;
            // Margins and wallet balances are parsed whatever their action value.
            case Channels.Margins:
                message = JsonSerializer.Deserialize<DeltaAssetMarginsResponse>(jsonDocument, m_serializerOptions);
                break;
            case Channels.WalletBalances:
                message = JsonSerializer.Deserialize<DeltaGetWalletBalanceResponse>(jsonDocument, m_serializerOptions);
                break;
            default:
                // Only the first unmatched reply is kept while isFinish is false. Later ones are
                // dropped until the flag is cleared. These replies still return false because
                // message stays null.
                if (!m_responseWaiter.isFinish)
                {
                    m_responseWaiter.Response = jsonDocument;
                    m_responseWaiter.isFinish = true;
                }
                break;
        }

        return message is not null && stream is not null;
    }
    /// <summary>
    /// Sends the request, then waits up to ten seconds on the shared waiter. It returns whatever
    /// Response holds once the wait ends.
    /// </summary>
    public override object SendRequest(object message, CancellationToken token)
    {
        SendMessage(message, token);
        m_responseWaiter.WaitForResponse(TimeSpan.FromSeconds(10), token);
        return m_responseWaiter.Response;
    }

    protected override DeltaWebSocketSubscriptionRequest CreateDeltaSubscriptionMessage(StreamMetadata?[] streams,
        bool isSubscribing)
    {
        List<DeltaWebSocketSubscriptionChannel> subscriptionsRequest = new();
        // Each entry is dereferenced, so a null entry throws a NullReferenceException. Duplicate
        // streams produce duplicate channel entries.
        foreach (StreamMetadata? item in streams)
        {
            subscriptionsRequest.Add(new DeltaWebSocketSubscriptionChannel
            {
                Name = item.Name,
                Symbols = new string[] { "all" }
            });
        }

        DeltaWebSocketSubscriptionRequest request = new(isSubscribing)
        {
            Payload = new DeltaWebSocketSubscriptionPayload
            {
                Channels = subscriptionsRequest.ToArray()
            }
        };

        return request;
    }
}
