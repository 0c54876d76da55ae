/*
 * Adapter for market-data streams. An incoming message with a symbol is keyed by a stream whose
 * Name joins the symbol and channel type with "|" and whose Topic is the channel type, then
 * deserialized into the response type for that channel. Outgoing subscriptions undo this: each
 * stream Name is split at the delimiter, and its symbol part is grouped under the stream's Topic,
 * so one request lists each channel once with all of its symbols. Concat is the single place where
 * the combined names are built.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using DeltaVendor.API.Requests;
using DeltaVendor.API.Responses;
using StreamConnectionManager.Models;
namespace DeltaVendor.API;

internal class DeltaStreamConnectionAdapterPublic : DeltaStreamConnectionAdapter
{
    /// <summary>
    /// Concat and CreateDeltaSubscriptionMessage both rely on this delimiter. Changing it in only
    /// one place would break the split-back of names.
    /// </summary>
    protected const string ChannelDelimiter = "|";

    protected const string Symbol = "symbol";
    protected const string SymbolShort = "s";
    private readonly WebServer.DeltaMarketClient m_sourceVendor;

    public DeltaStreamConnectionAdapterPublic(JsonSerializerOptions serializerOptions,
        WebServer.DeltaMarketClient sourceVendor, string vendorName) : base(serializerOptions,
        vendorName)
    {
        m_sourceVendor = sourceVendor;
    }

    protected override bool ParseDeltaSourceMessage(JsonDocument jsonDocument, string type,
        out StreamMetadata? stream, out object? message)
    {
        message = null;
        stream = null;

        // The full "symbol" key is tried first, then the short "s". A message with neither key
        // returns false and gets no stream.
        if (jsonDocument.RootElement.TryGetProperty(Symbol, out JsonElement symbol) ||
            jsonDocument.RootElement.TryGetProperty(SymbolShort, out symbol))
        {
            // A JSON null symbol gives null here, and Concat then yields "|" followed by the type.
            string? instrumentName = symbol.GetString();
            // For symbol BTCUSD on channel type T, the local named topic is "BTCUSD|T" and becomes
            // Name, while type T becomes Topic.
            string topic = Concat(instrumentName, type);

            stream = new StreamMetadata
            {
                Topic = type,
                Name = topic
            };

            // Any type outside these six leaves message null, so the method returns false even
            // though a stream was built.
            switch (type)
            {
                case Delta.API.Channels.Trade:
                    message = JsonSerializer.Deserialize<DeltaTradeResponse>(jsonDocument, m_serializerOptions);
                    break;
                case Delta.API.Channels.Ticker:
                    message = JsonSerializer.Deserialize<DeltaTickerResponse>(jsonDocument, m_serializerOptions);
                    break;
                case Delta.API.Channels.MarkPrice:
                    message = JsonSerializer.Deserialize<DeltaGetMarkPriceResponse>(jsonDocument, m_serializerOptions);
                    break;
                case Delta.API.Channels.BidAsk:
                    message = JsonSerializer.Deserialize<DeltaBidAskResponse>(jsonDocument, m_serializerOptions);
                    break;
                case Delta.API.Channels.OrderbookSnapshot:
                    message = JsonSerializer.Deserialize<DeltaOrderbookSnapshotResponse>(jsonDocument, m_serializerOptions);
                    break;
                case Delta.API.Channels.OrderbookUpdate:
                    message = JsonSerializer.Deserialize<DeltaOrderbookUpdateResponse>(jsonDocument, m_serializerOptions);
                    break;
            }
        }

        return message is not null && stream is not null;
    }

    protected override DeltaWebSocketSubscriptionRequest CreateDeltaSubscriptionMessage(StreamMetadata?[] streams,
        bool isSubscribing)
    {
        Dictionary<string, List<string>> subscriptionsRequest = new();
        foreach (StreamMetadata? item in streams)
        {
            // For a Name of "BTCUSD|T", parsed[0] is "BTCUSD". A null entry or a null Name throws.
            string[] parsed = item.Name.Split(ChannelDelimiter);
            if (parsed.Length == 0)
            {
                continue;
            }

            // Groups symbols by Topic, creating the list when a Topic is first seen. For example,
            // A|T, B|T and A|U become T:[A,B] and U:[A]. A repeated symbol is added twice.
            if (!subscriptionsRequest.TryGetValue(item.Topic, out List<string>? symbols))
            {
                subscriptionsRequest[item.Topic] = symbols = new List<string>();
            }

            symbols.Add(parsed[0]);
        }

        DeltaWebSocketSubscriptionRequest request = new(isSubscribing)
        {
            Payload = new DeltaWebSocketSubscriptionPayload
            {
                Channels = subscriptionsRequest.Select(pair => new DeltaWebSocketSubscriptionChannel
                {
                    Name = pair.Key,
                    Symbols = pair.Value.ToArray()
                }).ToArray()
            }
        };

        return request;
    }

    /// <summary>
    /// Output is split back at the first delimiter. A symbol that itself contains "|" would come
    /// back shortened to the part before it.
    /// </summary>
    internal static string Concat(string instrumentId, string channelName)
    {
        return instrumentId + ChannelDelimiter + channelName;
    }
}
