/*
 * Translates between the stream connection manager and the exchange's WebSocket protocol.
 * Subscribe and Unsubscribe build a request through overridable hooks, update the set of
 * subscribed streams, and pass the request to SendRequest. SendRequest numbers the request, sends
 * it through StreamSender and blocks on responseWaiter. TryParseMessage runs for each incoming
 * text frame: it releases that wait when a reply with an id arrives, routes stream frames by the
 * topic after '@', and treats everything else as a pushed account event. StreamSender has to be
 * set before any request is sent.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Streams;
using BinanceAPI.Models.Trading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Mitano.Utilities.ResponseWaiter;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace BinanceAPI.Business;

public class BinanceStreamConnectionAdapter : IStreamConnectionAdapter
{
    private readonly string connectorId;
    private readonly IDebugLogger logger;
    private readonly JsonSerializerSettings serializerSettings;

    /// <summary>
    /// Source of request ids; Interlocked.Increment gives concurrent sends distinct ids, starting
    /// from 1.
    /// </summary>
    private long requestCounter;
    /// <summary>
    /// Matches each sent request id with the reply that TryParseMessage later reports; it is
    /// constructed with a five-second timeout.
    /// </summary>
    private readonly ResponseWaiter<long> responseWaiter;
    /// <summary>
    /// Filled by Subscribe and emptied by Unsubscribe; pushed account events are reported under an
    /// entry of this set, because those frames carry no stream name.
    /// </summary>
    private readonly HashSet<StreamMetadata> subscribedStreams;
        
    public BinanceStreamConnectionAdapter(string connectorId, IDebugLogger logger, JsonSerializerSettings serializerSettings)
    {
        this.connectorId = connectorId;
        this.logger = logger;
        this.serializerSettings = serializerSettings;

        this.responseWaiter = new ResponseWaiter<long>(TimeSpan.FromSeconds(5));
        this.subscribedStreams = new HashSet<StreamMetadata>();
    }
        
    public IStreamSender StreamSender { get; set; }

    public void Subscribe(StreamMetadata[] streams, CancellationToken cancellationToken)
    {
        // The request is built before the set changes, so a hook that throws, such as the account
        // adapters' single-stream check, leaves the set untouched.
        var request = this.PrepareSubscribeRequest(streams);
        foreach (StreamMetadata stream in streams)
            this.subscribedStreams.Add(stream);

        this.SendRequest(request, cancellationToken);
    }

    protected virtual BinanceStreamConnectorRequest PrepareSubscribeRequest(StreamMetadata[] streams)
    {
        // Default form: a SUBSCRIBE request whose params are the stream names, each of the form
        // name@topic.
        return new BinanceStreamConnectorRequest<string[]>
        {
            Method = "SUBSCRIBE",
            Params = streams
                .Select(s => s.Name)
                .ToArray()
        };
    }

    public void Unsubscribe(StreamMetadata[] streams, CancellationToken cancellationToken)
    {
        var request = this.PrepareUnsubscribeRequest(streams);
        foreach (StreamMetadata stream in streams)
        {
            this.subscribedStreams.Remove(stream);
        }

        this.SendRequest(request, cancellationToken);
    }

    protected virtual BinanceStreamConnectorRequest PrepareUnsubscribeRequest(StreamMetadata[] streams)
    {
        return new BinanceStreamConnectorRequest<string[]>
        {
            Method = "UNSUBSCRIBE",
            Params = streams
                .Select(s => s.Name)
                .ToArray()
        };
    }
        
    /// <summary>
    /// Takes object to satisfy the interface but accepts only BinanceStreamConnectorRequest, and
    /// returns the reply object that the waiter delivers.
    /// </summary>
    public object SendRequest(object message, CancellationToken cancellationToken)
    {
        if (message is not BinanceStreamConnectorRequest request) 
            throw new InvalidOperationException($"BinanceStreamConnectorRequest was expected, but {message.GetType().Name} received");
            
        // The id is set just before serialization, so the JSON that is sent and the waiter's key
        // hold the same number.
        request.Id = Interlocked.Increment(ref this.requestCounter);
        var json = JsonConvert.SerializeObject(request);

        // The send action is passed to the waiter, which runs it and waits for the reply that
        // TryParseMessage passes to CheckResponse under the same id.
        this.responseWaiter.WaitResponseAfter<BinanceStreamConnectorResponse>(() =>
        {
            this.DebugLog("wss output: " + json);
            this.StreamSender.Send(json, cancellationToken);
        }, request.Id, out BinanceStreamConnectorResponse response, cancellationToken);

        return response;
    }

    /// <summary>
    /// Does nothing; no ping frame is sent from this adapter.
    /// </summary>
    public void Ping(CancellationToken cancellationToken)
    {
    }

    public bool TryParseMessage(string json, out StreamMetadata streamMetadata, out object message)
    {
        streamMetadata = null;
        message = null;

        // Parsing as a JContainer accepts both objects and arrays; a JSON null yields null, and
        // the method returns false.
        var container = JsonConvert.DeserializeObject<Newtonsoft.Json.Linq.JContainer>(json, this.serializerSettings);
        if (container == null)
            return false;

        // A frame that has an id is a reply to SendRequest: it only releases the waiter, and the
        // method returns false because message stays null.
        if (container["id"] != null) // responses
        {
            DebugLog("wss input: " + json);
            var response = container.ToObject<BinanceStreamConnectorResponse>();
            if (response == null)
                return false;
            this.responseWaiter.CheckResponse(response.RequestId, response);
        }
        else if (container["stream"] is { } streamNode && streamNode.Value<string>() is { } streamValue && !string.IsNullOrEmpty(streamValue) && TryParseStreamTopic(streamValue, out string streamTopic)) // streams
        {
            // Reached only when the stream name contains '@'; a name without '@' falls through to
            // the pushed-event branch. The text after the first '@' chooses the payload type, so
            // x@depth5@500ms gives the topic depth5@500ms.
            streamMetadata = new StreamMetadata { Name = streamValue, Topic = streamTopic };
            // A topic with no case here leaves message null, so the method returns false and the
            // frame is dropped.
            switch (streamTopic)
            {
                case "bookTicker":
                    message = JsonConvert.DeserializeObject<BinanceStreamConnectorMessage<BinanceOrderBookTicker>>(json, this.serializerSettings)?.Data;
                    break;

                case "ticker":
                    message = JsonConvert.DeserializeObject<BinanceStreamConnectorMessage<BinanceTicker>>(json, this.serializerSettings)?.Data;
                    break;

                case "depth@100ms":
                    message = JsonConvert.DeserializeObject<BinanceStreamConnectorMessage<BinanceDiffDepth>>(json, this.serializerSettings)?.Data;
                    break;

                case "trade":
                    message = JsonConvert.DeserializeObject<BinanceStreamConnectorMessage<BinanceTrade>>(json, this.serializerSettings)?.Data;
                    break;

                case "aggTrade":
                    message = JsonConvert.DeserializeObject<BinanceStreamConnectorMessage<BinanceAggregatedTrade>>(json, this.serializerSettings)?.Data;
                    break;

                // Additional streams
                case "markPrice@1s":
                    message = JsonConvert.DeserializeObject<BinanceStreamConnectorMessage<BinancePremiumIndex>>(json, this.serializerSettings)?.Data;
                    break;

                // Both partial-book intervals use the same payload type.
                case "depth5@500ms":
                case "depth5@1000ms":
                    message = JsonConvert.DeserializeObject<BinanceStreamConnectorMessage<BinanceOrderBook>>(json, this.serializerSettings)?.Data;
                    break;

                case "kline_1m":
                    message = JsonConvert.DeserializeObject<BinanceStreamConnectorMessage<BinanceBar>>(json, this.serializerSettings)?.Data;
                    break;
            }
        }
        else // pushed notifications
        {
            this.DebugLog("wss input: " + json);
            // Pushed account events carry no stream name, so they are reported under the first
            // entry of subscribedStreams; when the set is empty, streamMetadata stays null and the
            // result is false.
            streamMetadata = this.subscribedStreams.FirstOrDefault();
            message = null;

            // V3 has custom `event` property with `e` property containing payload
            // V1 has no custom `event` property and `e` property directly under response
            json = UnwrapEventContainer(ref container, json);
            // After the hook, container holds the event itself; a frame with no "e" field throws
            // here rather than returning false.
            var eventType = container["e"]?.ToObject<string>() 
                            ?? throw new ArgumentOutOfRangeException("Unsupported message: " + json);
            // All three futures order events map to BinanceExecution, and futures ACCOUNT_UPDATE
            // shares BinanceAccountUpdate with the spot position event; an unmatched event type
            // leaves message null.
            switch (eventType)
            {
                case "outboundAccountPosition":
                    message = JsonConvert.DeserializeObject<BinanceAccountUpdate>(json, this.serializerSettings);
                    break;

                case "balanceUpdate":
                    message = JsonConvert.DeserializeObject<BinanceAccountBalance>(json, this.serializerSettings);
                    break;

                case "executionReport":
                    message = JsonConvert.DeserializeObject<BinanceExecution>(json, this.serializerSettings);
                    break;
                
                // futures
                case "ORDER_TRADE_UPDATE":
                    message = JsonConvert.DeserializeObject<BinanceExecution>(json, this.serializerSettings);
                    break;
                case "ALGO_UPDATE":
                    message = JsonConvert.DeserializeObject<BinanceExecution>(json, this.serializerSettings);
                    break;
                case "CONDITIONAL_ORDER_TRADE_UPDATE":
                    message = JsonConvert.DeserializeObject<BinanceExecution>(json, this.serializerSettings);
                    break;
                
                case "ACCOUNT_UPDATE":
                    message = JsonConvert.DeserializeObject<BinanceAccountUpdate>(json, this.serializerSettings);
                    break;

                // Additional account data events
                case "listenKeyExpired":
                    message = JsonConvert.DeserializeObject<BinanceListenKeyExpired>(json, this.serializerSettings);
                    break;
                
                case "MARGIN_CALL":
                    message = JsonConvert.DeserializeObject<BinanceMarginCall>(json, this.serializerSettings);
                    break;
                
                case "ACCOUNT_CONFIG_UPDATE":
                    message = JsonConvert.DeserializeObject<BinanceAccountConfigUpdate>(json, this.serializerSettings);
                    break;
                
                case "riskLevelChange":
                    message = JsonConvert.DeserializeObject<BinanceRiskLevelChange>(json, this.serializerSettings);
                    break;
            }
        }

        // Success requires both a stream and a payload: a stream frame with a known topic, or a
        // pushed event of a known type while at least one stream is subscribed.
        return streamMetadata != null && message != null;
    }

    /// <summary>
    /// Hook for subclasses whose events arrive wrapped. It must return the JSON text to deserialize
    /// and may replace container with the object whose "e" field is read; this default leaves both
    /// unchanged.
    /// </summary>
    protected virtual string UnwrapEventContainer(ref Newtonsoft.Json.Linq.JContainer container, string json)
    {
        return json;
    }

    /// <summary>
    /// Binary frames are not parsed; every call returns false.
    /// </summary>
    public bool TryParseMessage(byte[] date, out StreamMetadata streamMetadata, out object message)
    {
        streamMetadata = null;
        message = null;
        return false;
    }

    private void DebugLog(string text)
    {
        // The connector id prefix tells the output of several adapters apart; nothing is logged
        // when there is no logger.
        this.logger?.Log(this.connectorId + ": " + text);
    }
        
    /// <summary>
    /// Splits at the first '@', so "abc@depth@100ms" gives the topic "depth@100ms"; a name without
    /// '@' returns false with topic null.
    /// </summary>
    private static bool TryParseStreamTopic(string stream, out string topic)
    {
        topic = null;
        var pos = stream.IndexOf('@');
        if (pos == -1)
            return false;
        topic = stream.Substring(pos + 1);
        return true;
    }
}
