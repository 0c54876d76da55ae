/*
 * Decodes the private derivative stream into caller-chosen subclasses of the native order,
 * trigger-order, position and account models. Subscribe stores each stream's metadata under the
 * topic key that TryGetTopicKey derives from its name by prefix. TryParseStreamMessage passes the
 * incoming topic through the same function to find that metadata and pick the target type. All
 * requests share one ResponseWaiter: SendRequest clears it, sends and waits, and
 * TryProcessResponse completes it from any op message other than notify. Pings arrive in the op
 * field and get a pong op that echoes ts.
 */
namespace HuobiGlobalFullVendor.Huobi.Client
{
using System.Collections.Concurrent;
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.API.Models;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer.Integration;

internal class StreamPrivateProcessorHandler<TOrder, TTriggerOrder, TPosition, TAccount>: StreamProcessorHandlerBase
    where TOrder: NativeDerivativeOrder
    where TTriggerOrder: NativeDerivativeTriggerOrder
    where TPosition: NativeDerivativePosition
    where TAccount: NativeDerivativeAccount
{
    private const string OpKey = "op";
    private const string TsKey = "ts";
    private const string NotifyKey = "notify";
    private const string TopicKey = "topic";
    /// <summary>
    /// Keyed by topic key, not full stream name, so two subscribed names that map to the same key
    /// replace each other's metadata.
    /// </summary>
    private readonly IDictionary<string, StreamMetadata> streams;
    /// <summary>
    /// One waiter for every request, so any reply completes whichever request is currently waiting.
    /// </summary>
    private readonly ResponseWaiter<DerivativeStreamResponse> responseWaiter;

    public StreamPrivateProcessorHandler()
    {
        this.responseWaiter = new ResponseWaiter<DerivativeStreamResponse>(0);
        this.streams = new ConcurrentDictionary<string, StreamMetadata>();
    }
    
    /// <summary>
    /// Requires op to equal the ping value; a ping without ts returns false and gets no reply.
    /// </summary>
    protected override bool TryProcessPing(Newtonsoft.Json.Linq.JObject t)
    {
        var opToken = t.SelectToken(StringTable.OpField());
        if (opToken == null || opToken.ToString() != StringTable.Ping())
        {
            return false;
        }

        var tsToken = t.SelectToken(StringTable.TsField());
        if (tsToken != null)
        {
            this.Send(new OpMessage<string, long>(StringTable.Pong(), tsToken.Value<long>()), CancellationToken.None);
            return true;
        }

        return false;
    }

    /// <summary>
    /// Always false, so this handler never treats an incoming message as a pong.
    /// </summary>
    protected override bool IsPong(Newtonsoft.Json.Linq.JObject t)
    {
        return false;
    }
    
    /// <summary>
    /// Only notify messages yield data: another op returns false, and a message without op also
    /// returns false because value stays null. The topic must map to a key that Subscribe recorded,
    /// otherwise metadata stays null and nothing is decoded.
    /// </summary>
    protected override bool TryParseStreamMessage(Newtonsoft.Json.Linq.JObject t, out StreamMetadata metadata, out object value)
    {
        metadata = null;
        value = null;

        var opToken = t.SelectToken(StringTable.OpField());
        if (opToken != null)
        {
            if (opToken.Value<string>() != StringTable.NotifyOp())
            {
                return false;
            }

            var channelToken = t.SelectToken(StringTable.TopicField());
            if (channelToken == null)
            {
                return false;
            }

            var channel = channelToken.Value<string>();
            if (channel != null && this.TryGetTopicKey(channel, out var topicKey) && this.streams.TryGetValue(topicKey, out metadata))
            {
                if (topicKey == StringTable.OrderTopic() || topicKey == StringTable.OrderVariantTopic())
                {
                    // Order notifications deserialize the whole message, not its data field, into
                    // TOrder.
                    value = t.ToObject<TOrder>();
                }
                else if (topicKey == StringTable.TriggerOrderTopic() || topicKey == StringTable.TriggerOrderVariantTopic())
                {
                    var data = t.SelectToken(StringTable.DataField()).ToObject<TTriggerOrder[]>();
                    // The event type is read once per message and copied onto every trigger order
                    // in the batch.
                    var triggerEventType = t.SelectToken(StringTable.EventField()).ToObject<HoubiGlobalDirevativeTriggerEventType>();
                    foreach (var order in data)
                    {
                        order.EventType = triggerEventType;
                    }

                    value = data;
                }
                else if (topicKey == StringTable.AccountTopic() || topicKey == StringTable.AccountVariantTopic())
                {
                    value = t.SelectToken(StringTable.DataField()).ToObject<TAccount[]>();
                }
                else if (topicKey == StringTable.PositionTopic() || topicKey == StringTable.PositionVariantTopic())
                {
                    // A missing data field leaves value null here, so the method returns false.
                    value = t.SelectToken(StringTable.DataField())?.ToObject<TPosition[]>();
                }
            }
        }

        return value != null;
    }
    
    /// <summary>
    /// A message without an op field is not taken as a reply and goes to the base.
    /// </summary>
    protected override bool TryProcessResponse(Newtonsoft.Json.Linq.JObject t)
    {
        var statusToken = t.SelectToken(StringTable.OpField());
        if (statusToken != null && statusToken.ToString() != StringTable.NotifyOp())
        {
            // Every reply, error or success, completes the single shared waiter; notify updates go
            // to the base handling.
            this.responseWaiter.Response = t.ToObject<DerivativeStreamResponse>();
            this.responseWaiter.isFinish = true;
            return true;
        }

        return base.TryProcessResponse(t);
    }
    
    /// <summary>
    /// The subscription request is sent even when the name matches no topic key. Such a stream has
    /// no stored metadata, so TryParseStreamMessage rejects its notifications. The request flag is
    /// false here and true in Unsubscribe.
    /// </summary>
    public override void Subscribe(StreamMetadata[] streams, CancellationToken token)
    {
        foreach (var item in streams)
        {
            if (this.TryGetTopicKey(item.Name, out var topicKey))
            {
                this.streams[topicKey] = item;
            }

            this.Send(new TopicSubscriptionRequest(false)
            {
                Topic = item.Name
            }, token);
        }
    }

    public override void Unsubscribe(StreamMetadata[] streams, CancellationToken token)
    {
        foreach (var item in streams)
        {
            if (this.TryGetTopicKey(item.Name, out var topicKey))
            {
                this.streams.Remove(topicKey);
            }

            this.Send(new TopicSubscriptionRequest(true)
            {
                Topic = item.Name
            }, token);
        }
    }

    public override object SendRequest(object message, CancellationToken token)
    {
        if (!(message is StreamRequest obj))
        {
            return null;
        }

        if (message is DerivativeStreamRequest)
        {
            // Cleared before sending so a finish flag left by an earlier reply does not end this
            // wait at once.
            this.responseWaiter.isFinish = false;
            this.Send(obj, token);
            this.responseWaiter.WaitForResponse(TimeSpan.FromSeconds(60), token);
            return this.responseWaiter.Response;
        }

        return null;
    }
    
    private bool TryGetStream(string t, out StreamMetadata metadata)
    {
        metadata = null;
        var found = this.TryGetTopicKey(t, out var topicKey);
        if (!found)
        {
            return false;
        }

        return this.streams.TryGetValue(topicKey, out metadata);
    }

    /// <summary>
    /// Each family is tested by its base prefix first, and the variant key is chosen only when the
    /// name also starts with the variant prefix. With base B and variant V, a name starting with
    /// both gives V, and one starting with B alone gives B. Families are tried in order, so a name
    /// matching the order prefix never reaches the trigger-order test.
    /// </summary>
    private bool TryGetTopicKey(string t, out string topicKey)
    {
        topicKey = null;
        if (t.StartsWith(StringTable.OrderTopic()))
        {
            topicKey = t.StartsWith(StringTable.OrderVariantTopic()) ? StringTable.OrderVariantTopic() : StringTable.OrderTopic();
        }
        else if (t.StartsWith(StringTable.TriggerOrderTopic()))
        {
            topicKey = t.StartsWith(StringTable.TriggerOrderVariantTopic()) ? StringTable.TriggerOrderVariantTopic() : StringTable.TriggerOrderTopic();
        }
        else if (t.StartsWith(StringTable.AccountTopic()))
        {
            topicKey = t.StartsWith(StringTable.AccountVariantTopic()) ? StringTable.AccountVariantTopic() : StringTable.AccountTopic();
        }
        else if (t.StartsWith(StringTable.PositionTopic()))
        {
            topicKey = t.StartsWith(StringTable.PositionVariantTopic()) ? StringTable.PositionVariantTopic() : StringTable.PositionTopic();
        }

        return topicKey != null;
    }
}
}
