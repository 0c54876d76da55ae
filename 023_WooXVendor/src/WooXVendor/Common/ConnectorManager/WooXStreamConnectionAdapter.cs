/*
 * Connects a WooX WebSocket to the stream connection manager. Subscribe, unsubscribe, ping and
 * request calls become JSON frames sent through the assigned StreamSender. Incoming JSON text
 * becomes typed messages with stream metadata. Request replies are matched by id to waiters
 * registered in SendRequest, and pong frames release the wait inside Ping. Streams built with a
 * non-empty API key are private: they keep raw topic names and report the key as their topic,
 * while public names go through the topic parser.
 */
namespace WooXVendor.Common.ConnectorManager
{
    using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using System;
using System.Collections.Concurrent;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;
using global::WooXVendor.Core;
using global::WooXVendor.Streaming;

public class WooXStreamConnectionAdapter : IStreamConnectionAdapter
{
    private const string PingEvent = "ping";
    private const string PongEvent = "pong";
    private const string EventKey = "event";
    private const string TopicKey = "topic";
    /// <summary>
    /// Used both to serialize outgoing frames and to parse incoming text into a JContainer.
    /// </summary>
    private readonly JsonSerializerSettings settings;
    private readonly IWooXMarketTopicTypeParser topicParser;
    private readonly string streamApiKey;
    private readonly bool isPrivateStream;
    /// <summary>
    /// Holds pending SendRequest calls keyed by request id; TryParseMessage fills the matching
    /// waiter when a reply frame carrying that id arrives.
    /// </summary>
    private readonly ConcurrentDictionary<string, ResponseWaiter<JContainer>> responseWaiters;
    /// <summary>
    /// Starts unsignalled; Ping resets it and TryParseMessage sets it when a pong frame arrives.
    /// </summary>
    private readonly ManualResetEvent pongReceived;
    private IStreamSender streamSender;

    public WooXStreamConnectionAdapter(JsonSerializerSettings jsonSerializerSettings, IWooXMarketTopicTypeParser topicTypeParser, string apiKey)
    {
        settings = jsonSerializerSettings;
        topicParser = topicTypeParser;
        streamApiKey = apiKey;
        // A non-empty key marks a private stream, which changes how TryParseMessage picks the
        // topic and fills the reported Topic.
        isPrivateStream = !string.IsNullOrEmpty(streamApiKey);
        responseWaiters = new ConcurrentDictionary<string, ResponseWaiter<JContainer>>();
        pongReceived = new ManualResetEvent(false);
    }

    /// <summary>
    /// Must be assigned before any Subscribe, Ping or SendRequest, because Send calls through it
    /// directly.
    /// </summary>
    public IStreamSender StreamSender
    {
        get => streamSender;
        set => streamSender = value;
    }

    public void Subscribe(StreamMetadata[] streams, CancellationToken cancellationToken)
    {
        // Sends one frame per stream; the second constant is the only difference from Unsubscribe.
        foreach (var stream in streams)
        {
            Send(new SubscriptionRequestMessage<string, string, string>(
                Constants.S27,
                Constants.S28,
                stream.Name), cancellationToken);
        }
    }

    public void Unsubscribe(StreamMetadata[] streams, CancellationToken cancellationToken)
    {
        foreach (var stream in streams)
        {
            Send(new SubscriptionRequestMessage<string, string, string>(
                Constants.S27,
                Constants.S29,
                stream.Name), cancellationToken);
        }
    }

    public object SendRequest(object message, CancellationToken cancellationToken)
    {
        // Anything other than a WooXWsRequest has no id to match a reply to, so nothing is sent
        // and null is returned.
        if (message is not WooXWsRequest request)
        {
            return null;
        }

        var responseWaiter = new ResponseWaiter<JContainer>(0);

        // Registered before sending so that a reply parsed right after Send still finds its
        // waiter; a second request with the same id replaces the first waiter.
        responseWaiters[request.Id] = responseWaiter;

        Send(message, cancellationToken);

        responseWaiter.WaitForResponse(TimeSpan.FromSeconds(30), cancellationToken);

        // Removed whether or not a reply came, so a late reply with this id is then dropped by
        // TryParseMessage.
        responseWaiters.TryRemove(request.Id, out _);

        // Within this class, Response is assigned only by TryParseMessage when a matching reply
        // arrives.
        return responseWaiter.Response;
    }

    public void Ping(CancellationToken cancellationToken)
    {
        // Cleared first so that a pong left over from an earlier ping cannot end this wait early.
        pongReceived.Reset();

        SendPing(cancellationToken);

        // Waits until a pong arrives, the token is cancelled or 10 seconds pass (the stream manager
        // pings with no token); a ping left without its pong fails.
        if (WaitHandle.WaitAny(new[] { pongReceived, cancellationToken.WaitHandle }, TimeSpan.FromSeconds(10)) != 0)
        {
            // If the token fired, this throws OperationCanceledException; otherwise the missing
            // pong surfaces as a TimeoutException.
            cancellationToken.ThrowIfCancellationRequested();
            throw new TimeoutException();
        }
    }

    public bool TryParseMessage(string json, out StreamMetadata streamMetadata, out object message)
    {
        streamMetadata = null;
        message = null;

        var jobject = JsonConvert.DeserializeObject<JContainer>(json, settings);

        if (jobject == null)
        {
            return false;
        }

        var eventTypeValue = jobject.SelectToken(EventKey);

        // Frames with an event field are control or reply frames and never produce a message; only
        // ping and pong report success.
        if (eventTypeValue != null)
        {
            string eventValue = eventTypeValue.Value<string>();

            switch (eventValue)
            {
                case PingEvent:
                    // Server pings are answered at once, and CancellationToken.None keeps the
                    // reply independent of any caller's token; success comes back with null
                    // metadata and a null message.
                    SendPong(CancellationToken.None);
                    return true;
                case PongEvent:
                    pongReceived.Set();
                    return true;
                case Constants.S14 or Constants.S15:
                    // Reply frames carry the request id; a frame with no id, or with no pending
                    // waiter for it, is dropped.
                    var reqId = jobject[Constants.S30]?.ToString();

                    if (reqId == null
                        || !responseWaiters.TryGetValue(reqId, out var reqIdMessage))
                    {
                        break;
                    }

                    // Response is assigned before isFinish, so a waiter that sees the flag already
                    // has the payload.
                    reqIdMessage.Response = jobject;
                    reqIdMessage.isFinish = true;

                    break;
                default:
                    break;
            }

            return false;
        }

        var topicValue = jobject.SelectToken(TopicKey);

        if (topicValue == null)
        {
            return false;
        }

        var name = topicValue.ToString();
        string topic;

        // Private topics are used as they arrive; public names are mapped through the parser, and
        // a name it cannot parse rejects the frame.
        if (isPrivateStream)
        {
            topic = name;
        }
        else
        {
            if (!topicParser.TryParse(name, out topic))
            {
                return false;
            }
        }

        // The timestamp is optional; when it is absent, the typed messages below receive a null
        // timestamp.
        var timestamp = jobject.SelectToken(Constants.S16)?.Value<long>();
        var data = jobject.SelectToken(Constants.S31);

        if (data == null)
        {
            return false;
        }

        // Any topic not matched below leaves message null, so the method returns false.
        switch (topic)
        {
            case Constants.S32:
                {
                    message = ToResponseMessage<ExecutionResponseMessage>((r) => r.EventTime = timestamp);
                    break;
                }
            case Constants.S33:
                {
                    message = ToResponseMessage<EquityResponseMessage>((r) => r.UpdatedTime = timestamp);
                    break;
                }
            case Constants.S34:
                {
                    message = ToResponseMessage<WooXDepthUpdate>();
                    break;
                }
            case Constants.S35:
                {
                    message = ToResponseMessage<PositionResponseMessage>((r) => r.EquityUpdatedTime = timestamp);
                    break;
                }
            case Constants.S36:
                {
                    message = ToResponseMessage<AccountResponseMessage>((r) => r.Timestamp = timestamp);
                    break;
                }
            case Constants.S37:
                {
                    message = ToResponseMessage<OrderResponseMessage>();
                    break;
                }
            case Constants.S38:
                {
                    message = ToResponseMessage<WooXTradeUpdate>((r) => r.timestamp = timestamp);
                    break;
                }
            case Constants.S39:
                {
                    message = ToResponseMessage<KlineResponseMessage>();
                    break;
                }
            case Constants.S40:
                {
                    message = ToResponseMessage<BalancesStreamMessage>();
                    break;
                }
            case Constants.S41:
                {
                    message = ToResponseMessage<Models.WooXTicker>();
                    break;
                }
            case Constants.S42:
                {
                    message = ToResponseMessage<EventResponseMessage>();
                    break;
                }
            case Constants.S43:
                {
                    message = ToResponseMessage<InstrumentResponseMessage[]>();
                    break;
                }
            case global::WooXVendor.Common.WebSocketTopics.Bbo:
                {
                    message = ToResponseMessage<Models.WooXQuote>((r) => r.timestamp = timestamp);
                    break;
                }
        }

        // For a private stream, Topic is the API key, so every private message groups under that
        // key, while Name keeps the raw topic string.
        streamMetadata = new StreamMetadata
        {
            Name = name,
            Topic = isPrivateStream ? streamApiKey : topic
        };

        return streamMetadata != null
            && message != null;

        // Converts the captured data token to T and lets the caller stamp the frame-level
        // timestamp onto the result.
        T ToResponseMessage<T>(Action<T> action = null)
        {
            var it = data.ToObject<T>();

            if (action != null)
            {
                action(it);
            }

            return it;
        }
    }

    /// <summary>
    /// Binary frames are not handled: the method returns false with both outputs null.
    /// </summary>
    public bool TryParseMessage(byte[] date, out StreamMetadata streamMetadata, out object message)
    {
        streamMetadata = null;
        message = null;
        return false;
    }

    private void SendPing(CancellationToken cancellationToken)
    {
        var message = new SubscriptionRequestMessage { Event = PingEvent };
        Send(message, cancellationToken);
    }

    private void SendPong(CancellationToken cancellationToken)
    {
        var message = new SubscriptionRequestMessage { Event = PongEvent };
        Send(message, cancellationToken);
    }

    private void Send(
        object message,
        CancellationToken cancellationToken)
    {
        var json = JsonConvert.SerializeObject(message, settings);

        StreamSender.Send(json, cancellationToken);
    }
}
}
