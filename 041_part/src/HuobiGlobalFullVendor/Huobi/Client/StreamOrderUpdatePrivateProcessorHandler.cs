/*
 * Decodes private order-update stream messages through one base handler and three subclasses that
 * differ in which types they build. The base reads the channel field and resolves it through
 * StreamTopicRegistry to stream metadata and a topic type. It then calls the virtual
 * TryParseTopicData; each subclass handles its own topic types and passes the rest back to the
 * base. SendRequest registers a PositionResponseWaiter under the request id before sending, and
 * TryProcessResponse fills it when a message with that id arrives. Pings are answered with a pong
 * that echoes the received value.
 */
using System.Collections.Concurrent;
using HuobiGlobalFullVendor.API.Models;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiGlobalFullVendor.Huobi.Client;

/// <summary>
/// Decodes Orders and Matches payloads into OrderUpdateData and MatchUpdateData and sends its own
/// subscription message shape; positions and accounts fall to the base.
/// </summary>
internal class OrderUpdateSubscriptionProcessorHandler: StreamOrderUpdatePrivateProcessorHandler
{
    public OrderUpdateSubscriptionProcessorHandler(StreamTopicRegistry doMainFromTheEndpointUrlType)
        : base(doMainFromTheEndpointUrlType)
    {
    }

    /// <summary>
    /// Sends one message per stream: the topic key maps to the stream name. Arguments, if present,
    /// is read as comma-separated key/value pairs split by ArgumentSeparator; with separator S,
    /// "kSv,x" adds k mapped to v and drops x. A pair whose key equals the topic key overwrites the
    /// stream name, since both are set through the indexer.
    /// </summary>
    public override void Subscribe(StreamMetadata[] streams, CancellationToken token)
    {
        foreach (var stream in streams)
        {
            Dictionary<string, string> dictionary = new Dictionary<string, string>()
            {
                [StringTable.SubscriptionTopicKey()] = stream.Name
            };
            if (!string.IsNullOrEmpty(stream.Arguments))
            {
                foreach (var str in stream.Arguments.Split(','))
                {
                    var strArray = str.Split(StringTable.ArgumentSeparator());
                    // A piece with no separator, or with more than one, does not split into
                    // exactly two parts and is skipped silently.
                    if (strArray.Length == 2)
                        dictionary[strArray[0]] = strArray[1];
                }
            }

            this.Send(dictionary, token);
        }
    }

    protected override bool TryParseTopicData(Newtonsoft.Json.Linq.JObject t, string topic, OrderUpdateTopicType topicType, StreamMetadata metadata, out object data)
    {
        switch (topicType)
        {
            case OrderUpdateTopicType.Orders:
                data = t.SelectToken(StringTable.PayloadField())?.ToObject<OrderUpdateData>();
                break;
            case OrderUpdateTopicType.Matches:
                data = t.SelectToken(StringTable.PayloadField())?.ToObject<MatchUpdateData>();
                break;
            default:
                return base.TryParseTopicData(t, topic, topicType, metadata, out data);
        }
        // False when the payload field is missing or deserializes to null, so the message is not
        // reported as parsed.
        return data != null;
    }
}

/// <summary>
/// Reads both Positions and Accounts from the payload field as PositionData. The base instead reads
/// positions from the list field as PositionEntry[] and accounts as AccountUpdateData. Its
/// Subscribe, Unsubscribe and TryProcessMessage overrides only call the base.
/// </summary>
internal class PositionUpdateProcessorHandler : StreamOrderUpdatePrivateProcessorHandler
{
    public PositionUpdateProcessorHandler(StreamTopicRegistry doMainFromTheEndpointUrlType)
        : base(doMainFromTheEndpointUrlType)
    {
    }

    protected override bool TryParseTopicData(Newtonsoft.Json.Linq.JObject t, string topic, OrderUpdateTopicType topicType, StreamMetadata metadata, out object data)
    {
        switch (topicType)
        {
            case OrderUpdateTopicType.Positions:
            case OrderUpdateTopicType.Accounts:
                data = t.SelectToken(StringTable.PayloadField())?.ToObject<PositionData>();
                break;
            default:
                return base.TryParseTopicData(t, topic, topicType, metadata, out data);
        }
        return data != null;
    }

    public override void Subscribe(StreamMetadata[] streams, CancellationToken token)
    {
        base.Subscribe(streams, token);
    }

    public override void Unsubscribe(StreamMetadata[] streams, CancellationToken token)
    {
        base.Unsubscribe(streams, token);
    }

    protected override bool TryProcessMessage(Newtonsoft.Json.Linq.JObject t, out StreamMetadata metadata, out object data)
    {
        return base.TryProcessMessage(t, out metadata, out data);
    }
}

/// <summary>
/// Same topic split as OrderUpdateSubscriptionProcessorHandler, but builds the extended order and
/// match types and keeps the base Subscribe.
/// </summary>
internal class ExtendedOrderUpdateProcessorHandler : StreamOrderUpdatePrivateProcessorHandler
{
    public ExtendedOrderUpdateProcessorHandler(StreamTopicRegistry doMainFromTheEndpointUrlType)
        : base(doMainFromTheEndpointUrlType)
    {
    }

    protected override bool TryParseTopicData(Newtonsoft.Json.Linq.JObject t, string topic, OrderUpdateTopicType topicType, StreamMetadata metadata, out object data)
    {
        switch (topicType)
        {
            case OrderUpdateTopicType.Orders:
                data = t.SelectToken(StringTable.PayloadField())?.ToObject<ExtendedOrderUpdateData>();
                break;
            case OrderUpdateTopicType.Matches:
                data = t.SelectToken(StringTable.PayloadField())?.ToObject<ExtendedMatchUpdateData>();
                break;
            default:
                return base.TryParseTopicData(t, topic, topicType, metadata, out data);
        }
        return data != null;
    }
}

internal class StreamOrderUpdatePrivateProcessorHandler : StreamProcessorHandlerBase
{
    private StreamTopicRegistry topicRegistry;
    /// <summary>
    /// Pending requests keyed by request id; concurrent because SendRequest adds and removes
    /// entries while incoming replies look them up.
    /// </summary>
    private readonly IDictionary<long, ResponseWaiterBase> requestWaiters;

    public StreamOrderUpdatePrivateProcessorHandler(StreamTopicRegistry doMainFromTheEndpointUrlType)
    {
        this.topicRegistry = doMainFromTheEndpointUrlType;
        this.requestWaiters = new ConcurrentDictionary<long, ResponseWaiterBase>();
    }
    
    /// <summary>
    /// Returns true with a null value when the message has no channel field. It also returns true
    /// when the registry cannot resolve the channel, because the negated TryResolve short-circuits
    /// the call. Only a resolved channel reaches TryParseTopicData, whose result becomes the return
    /// value.
    /// </summary>
    protected override bool TryParseStreamMessage(Newtonsoft.Json.Linq.JObject t, out StreamMetadata metadata, out object value)
    {
        value = null;
        metadata = null;
        var topicToken = t.SelectToken(StringTable.ChannelField());
        if (topicToken == null)
        {
            return true;
        }

        var topic = topicToken.ToString();
        return !this.topicRegistry.TryResolve(topic, out metadata, out var topicType) || this.TryParseTopicData(t, topic, topicType, metadata, out value);
    }

    /// <summary>
    /// Any message whose request id parses as a long counts as handled and returns true, even when
    /// no waiter is registered or the waiter is not a PositionResponseWaiter. A missing or
    /// non-numeric id goes to the base.
    /// </summary>
    protected override bool TryProcessResponse(Newtonsoft.Json.Linq.JObject t)
    {
        var cidToken = t.SelectToken(StringTable.RequestIdField());
        if (cidToken != null && long.TryParse(cidToken.ToString(), out var result))
        {
            if (this.requestWaiters.TryGetValue(result, out var responseWaiterBase) && responseWaiterBase is PositionResponseWaiter waiter)
            {
                waiter.Response = t.ToObject<OrderUpdateResponse<PositionData[]>>();
                // Set after Response so a waiter that sees the finish flag finds the response
                // already assigned.
                waiter.isFinish = true;
            }

            return true;
        }

        return base.TryProcessResponse(t);
    }
    
    /// <summary>
    /// Base decoding: Positions come from the list field as PositionEntry[], and Accounts from the
    /// payload field as AccountUpdateData. Any other topic type leaves data null and returns false.
    /// </summary>
    protected virtual bool TryParseTopicData(Newtonsoft.Json.Linq.JObject t, string topic, OrderUpdateTopicType topicType, StreamMetadata metadata, out object data)
    {
        data = null;
        switch (topicType)
        {
            case OrderUpdateTopicType.Positions:
                data = t.SelectToken(StringTable.ListField())?.ToObject<PositionEntry[]>();
                break;
            case OrderUpdateTopicType.Accounts:
                data = t.SelectToken(StringTable.PayloadField())?.ToObject<AccountUpdateData>();
                break;
        }

        return data != null;
    }

    /// <summary>
    /// A message without the ping field returns false so other handling can run; otherwise the
    /// value is read as a long and sent back in a PongMessage.
    /// </summary>
    protected override bool TryProcessPing(Newtonsoft.Json.Linq.JObject t)
    {
        var tsToken = t.SelectToken(StringTable.Ping());
        if (tsToken == null)
        {
            return false;
        }

        var ts = tsToken.Value<long>();
        this.Send(new PongMessage<long>(ts), CancellationToken.None);
        return true;
    }

    protected override bool IsPong(Newtonsoft.Json.Linq.JObject t)
    {
        return t.SelectToken(StringTable.Pong()) != null;
    }

    /// <summary>
    /// Only an OrderUpdateStreamRequest that is also a StreamRequest is sent; anything else returns
    /// null without sending. The waiter is registered before Send so a fast reply can find it. The
    /// call blocks for at most 60 seconds, and the entry is removed before Response is returned.
    /// </summary>
    public override object SendRequest(object message, CancellationToken token)
    {
        if (!(message is StreamRequest obj))
        {
            return null;
        }

        if (message is not OrderUpdateStreamRequest)
        {
            return null;
        }

        var waiter = new PositionResponseWaiter(obj.Id);
        this.requestWaiters[obj.Id] = waiter;
        this.Send(obj, token);
        waiter.WaitForResponse(TimeSpan.FromSeconds(60), token);
        this.requestWaiters.Remove(obj.Id);
        return waiter.Response;
    }
}
