/*
 * Decodes the private spot stream, where push messages carry an exact channel name that selects
 * account, order or trade-clearing update types. Subscribe records metadata under the full channel
 * name, and TryParseStreamMessage looks it up under the same name. Requests share one
 * ResponseWaiter, which SendRequest waits on. TryProcessResponse completes it only when the
 * channel field holds the error value. Pings arrive in the action field with a nested timestamp
 * and are echoed back in a pong action.
 */
using System.Collections.Concurrent;
using HuobiGlobalFullVendor.API;
using HuobiGlobalFullVendor.API.Models;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiGlobalFullVendor.Huobi.Client;

internal class StreamSpotPrivateProcessorHandler : StreamProcessorHandlerBase
{
    private const string ActionKey = "action";
    private const string DataTsKey = "data.ts";
    private const string PushKey = "push";
    private readonly IDictionary<string, StreamMetadata> streams;
    private readonly ResponseWaiter<SpotStreamResponse> responseWaiter;

    public StreamSpotPrivateProcessorHandler()
    {
        this.streams = new ConcurrentDictionary<string, StreamMetadata>();
        this.responseWaiter = new ResponseWaiter<SpotStreamResponse>(0);
    }
    
    /// <summary>
    /// Replies only when action equals the ping value and the timestamp field exists, wrapping the
    /// echoed value in a TimestampPayload; otherwise returns false.
    /// </summary>
    protected override bool TryProcessPing(Newtonsoft.Json.Linq.JObject t)
    {
        var actionToken = t.SelectToken(StringTable.ActionField());
        if (actionToken == null || actionToken.ToString() != StringTable.Ping())
        {
            return false;
        }

        var tsToken = t.SelectToken(StringTable.DataTsField());
        if (tsToken != null)
        {
            this.Send(new ActionMessage<string, TimestampPayload<long>>(StringTable.Pong(), new TimestampPayload<long>(tsToken.Value<long>())), CancellationToken.None);
            return true;
        }

        return false;
    }

    protected override bool IsPong(Newtonsoft.Json.Linq.JObject t)
    {
        return false;
    }

    /// <summary>
    /// Channels match exactly, unlike the prefix matching in the derivative handler. The metadata
    /// lookup result is ignored, so data for an unsubscribed channel is still returned with null
    /// metadata and the method returns true. An unknown channel or a missing data field returns
    /// false.
    /// </summary>
    protected override bool TryParseStreamMessage(Newtonsoft.Json.Linq.JObject t, out StreamMetadata metadata, out object value)
    {
        metadata = null;
        value = null;
        var actionToken = t.SelectToken(StringTable.ActionField());
        if (actionToken != null)
        {
            if (actionToken.Value<string>() == StringTable.PushAction())
            {
                var channelToken = t.SelectToken(StringTable.ChannelField());
                var channel = channelToken?.Value<string>();
                if (channel != null)
                {
                    if (channel == StringTable.AccountsChannel())
                    {
                        value = t.SelectToken(StringTable.DataField())?.ToObject<SpotAccountUpdate>();
                        this.streams.TryGetValue(StringTable.AccountsChannel(), out metadata);
                    }
                    else if (channel == StringTable.OrdersChannel())
                    {
                        value = t.SelectToken(StringTable.DataField())?.ToObject<SpotOrderUpdate>();
                        this.streams.TryGetValue(StringTable.OrdersChannel(), out metadata);
                    }
                    else if (channel == StringTable.TradeClearingChannel())
                    {
                        value = t.SelectToken(StringTable.DataField())?.ToObject<SpotTradeClearing>();
                        this.streams.TryGetValue(StringTable.TradeClearingChannel(), out metadata);
                    }
                }
            }
        }

        return value != null;
    }

    /// <summary>
    /// Only a message whose channel field equals the error value completes the waiter; all others
    /// go to the base.
    /// </summary>
    protected override bool TryProcessResponse(Newtonsoft.Json.Linq.JObject t)
    {
        var codeToken = t.SelectToken(StringTable.ChannelField());
        if (codeToken != null && codeToken.ToString() == StringTable.ErrorValue())
        {
            this.responseWaiter.Response = t.ToObject<SpotStreamResponse>();
            this.responseWaiter.isFinish = true;
            return true;
        }

        return base.TryProcessResponse(t);
    }
    
    /// <summary>
    /// Keyed by the full name, so subscribing the same name again replaces its metadata. The
    /// request flag is false here and true in Unsubscribe.
    /// </summary>
    public override void Subscribe(StreamMetadata[] streams, CancellationToken token)
    {
        foreach (var item in streams)
        {
            this.streams[item.Name] = item;
            this.Send(new ChannelSubscriptionRequest(false)
            {
                Channel = item.Name
            }, token);
        }
    }

    public override void Unsubscribe(StreamMetadata[] streams, CancellationToken token)
    {
        foreach (var item in streams)
        {
            this.streams.Remove(item.Name);
            this.Send(new ChannelSubscriptionRequest(true)
            {
                Channel = item.Name
            }, token);
        }
    }

    /// <summary>
    /// Only a SpotStreamRequest that is also a StreamRequest is sent; others return null. The call
    /// blocks for at most 60 seconds and returns whatever Response holds afterwards.
    /// </summary>
    public override object SendRequest(object message, CancellationToken token)
    {
        if (!(message is StreamRequest obj))
        {
            return null;
        }

        if (message is not SpotStreamRequest)
        {
            return null;
        }

        this.Send(obj, token);
        this.responseWaiter.WaitForResponse(TimeSpan.FromSeconds(60), token);
        return this.responseWaiter.Response;
    }
}
