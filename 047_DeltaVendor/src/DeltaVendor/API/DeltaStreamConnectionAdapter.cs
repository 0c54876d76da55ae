/*
 * Turns outgoing request objects into JSON sent through an injected stream sender, and sorts
 * incoming JSON text by its "type" property. A ping request blocks for up to five seconds until
 * TryParseMessage sees a pong and signals the reset event that both methods share. Subscribe and
 * Unsubscribe pass only a flag to a subclass, which builds the channel payload. Every typed
 * message other than a pong goes to the subclass parser. StreamSender must be assigned before
 * anything is sent.
 */
using System.Text.Json;
using DeltaVendor.API.Requests;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
namespace DeltaVendor.API;

internal abstract class DeltaStreamConnectionAdapter : IStreamConnectionAdapter
{
    protected const string Type = "type";

    protected const string Timestamp = "ts";

    protected const string RequestId = "req_id";

    protected const string PingMessage = "ping";

    protected const string PongMessage = "pong";

    protected const string SubscribeMessage = "subscribe";

    protected const string UnsubscribeMessage = "unsubscribe";
    /// <summary>
    /// Manual-reset event shared by Ping and TryParseMessage. The parser sets it when a pong
    /// arrives, and it stays signalled until the next Ping resets it.
    /// </summary>
    private readonly ManualResetEvent m_pingEvent;

    protected readonly JsonSerializerOptions m_serializerOptions;

    private readonly string m_vendorName;

    /// <summary>
    /// Remains null until the StreamSender setter runs. Because the getter uses the null-forgiving
    /// operator, SendMessage called before assignment fails with a NullReferenceException.
    /// </summary>
    private IStreamSender? m_streamSender;

    public DeltaStreamConnectionAdapter(JsonSerializerOptions serializerOptions, string vendorName)
    {
        m_serializerOptions = serializerOptions;
        m_vendorName = vendorName;
        m_pingEvent = new ManualResetEvent(false);
    }

    protected abstract bool ParseDeltaSourceMessage(
        JsonDocument jsonDocument,
        string type,
        out StreamMetadata? stream,
        out object? message);

    protected abstract DeltaWebSocketSubscriptionRequest CreateDeltaSubscriptionMessage(StreamMetadata[] streams, bool isSubscribing);

    public IStreamSender StreamSender
    {
        set => m_streamSender = value;
        get => m_streamSender!;
    }

    public void Ping(CancellationToken token)
    {
        // Resetting before the send keeps a pong left over from an earlier ping from satisfying
        // this wait.
        m_pingEvent.Reset();
        SendMessage(new DeltaWebSocketRequest
        {
            RequestType = PingMessage,
        }, token);

        // The wait ignores the cancellation token, which only reaches the send. A missing pong
        // ends the wait after five seconds and raises the exception.
        if (!m_pingEvent.WaitOne(TimeSpan.FromSeconds(5)))
        {
            throw new Exception("Can't ping the server.");
        }
    }

    public void Subscribe(StreamMetadata?[] streams, CancellationToken token)
    {
        DeltaWebSocketSubscriptionRequest subscriptionRequest = CreateDeltaSubscriptionMessage(streams, true);
        SendMessage(subscriptionRequest, token);
    }

    public void Unsubscribe(StreamMetadata?[] streams, CancellationToken token)
    {
        DeltaWebSocketSubscriptionRequest subscriptionRequest = CreateDeltaSubscriptionMessage(streams, false);
        SendMessage(subscriptionRequest, token);
    }

    public bool TryParseMessage(string json, out StreamMetadata? streamMetadata, out object? message)
    {
        streamMetadata = null;
        message = null;
        // Text that is not valid JSON throws a JsonException from the deserializer before any
        // property is inspected.
        JsonDocument jsonDocument = JsonSerializer.Deserialize<JsonDocument>(json, m_serializerOptions)!;

        if (jsonDocument.RootElement.TryGetProperty(Type, out JsonElement type))
        {
            // A pong counts as handled. The method returns true while both out values stay null,
            // so callers must not expect a stream or a message for it.
            if (type.ValueEquals(PongMessage))
            {
                m_pingEvent.Set();
                return true;
            }

            return ParseDeltaSourceMessage(jsonDocument, type.GetString()!, out streamMetadata, out message);
        }

        // Reached only when there is no "type" property. Both out values are still null here, so
        // the result is false.
        return streamMetadata is not null && message is not null;
    }

    public bool TryParseMessage(byte[] date, out StreamMetadata? streamMetadata,
        out object? message)
    {
        streamMetadata = null;
        message = null;
        
        return false;
    }

    public virtual object SendRequest(object message, CancellationToken cancellationToken)
    {
        return null;
    }
    
    /// <summary>
    /// Outgoing requests use the same serializer options as incoming parsing, so property naming
    /// matches in both directions.
    /// </summary>
    protected void SendMessage(object obj, CancellationToken token)
    {
        StreamSender.Send(JsonSerializer.Serialize(obj, m_serializerOptions), token);
    }
}
