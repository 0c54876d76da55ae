/*
 * Keeps one subscriber per market symbol and routes each incoming message to the subscriber that
 * owns its stream name. All subscription types that map to the same topic and symbol share one
 * connection stream. ProcessSubscription keeps the subscriber and routing maps in step, and it
 * touches the connection only when a stream gains its first type or loses its last one. Plain
 * subscriptions also add a Daybar subscription on the same symbol, which is dropped again once a
 * single stream remains.
 */
using BybitV5API.API;
using BybitV5API.API.Models;
using StreamConnectionManager.Models;
using System.Collections.Concurrent;
using System.Text;

namespace BybitV5API.ConnectionManager.WebSocketManager;

internal class BybitMarketWebSocketManager : BybitWebSocketManager
{
    /// <summary>
    /// Maps a stream name to its subscriber for routing; an entry stays while any type on that
    /// stream remains.
    /// </summary>
    private readonly ConcurrentDictionary<string, BybitSubscriber> subscribersByStreamsMapper;
    private readonly ConcurrentDictionary<BybitSymbol, BybitSubscriber> subscribersCache;
    /// <summary>
    /// Maps an index's underlier back to the index symbol, since index prices are subscribed on the
    /// underlier's subscriber.
    /// </summary>
    private readonly ConcurrentDictionary<BybitSymbol, BybitIndexSymbol> indexSymbolsByUnderlierCache;
    private readonly ConcurrentDictionary<BybitSymbol, BybitSymbol> underlierByOptionSymbol;

    internal event Action<BybitMarketWebSocketManager, BybitSubscriber, StreamMetadata, object>? OnMessageReceived;

    public BybitMarketWebSocketManager() : base()
    {
        subscribersByStreamsMapper = [];
        subscribersCache = [];
        indexSymbolsByUnderlierCache = [];
        underlierByOptionSymbol = [];
    }

    internal override void Disconnect()
    {
        // Drops all routing and cached subscribers, so subscriptions made after this start from an
        // empty state.
        subscribersByStreamsMapper.Clear();
        subscribersCache.Clear();
        indexSymbolsByUnderlierCache.Clear();
        underlierByOptionSymbol.Clear();
        base.Disconnect();
    }

    internal void Subscribe(BybitSymbol symbol, BybitSubscriptionType type)
    {
        if (type == BybitSubscriptionType.IndexPrice && symbol is BybitIndexSymbol indexSymbol)
        {
            //save new underling to search inner subscriptions
            indexSymbolsByUnderlierCache[indexSymbol.Underlier] = indexSymbol;

            // subscribe for inner subscription for nested index (like USDT/RUB be based on USDTUSDT and USDTRUB)
            ProcessSubscription(indexSymbol.Underlier, type, true, false);
        }
        else if (type == BybitSubscriptionType.OptionUnderlyingPrice && symbol is BybitOptionSymbol optionSymbol)
        {
            // The option symbol itself is subscribed, not its underlier, and without the extra
            // Daybar subscription.
            underlierByOptionSymbol[optionSymbol] = optionSymbol.Underlier;

            ProcessSubscription(optionSymbol, type, true, false);
        }
        else
        {
            // All other cases subscribe the symbol itself and may add Daybar on it.
            ProcessSubscription(symbol, type, true);
        }
    }


    internal void Unsubscribe(BybitSymbol symbol, BybitSubscriptionType type)
    {
        if (type == BybitSubscriptionType.IndexPrice && symbol is BybitIndexSymbol indexSymbol)
        {
            // Mirrors Subscribe: the index link is removed, then the underlier is unsubscribed.
            _ = indexSymbolsByUnderlierCache.TryRemove(indexSymbol.Underlier, out var _);
            ProcessSubscription(indexSymbol.Underlier, type, false, false);
        }
        else if (type == BybitSubscriptionType.OptionUnderlyingPrice && symbol is BybitOptionSymbol optionSymbol)
        {
            _ = underlierByOptionSymbol.TryRemove(optionSymbol, out var _);
            ProcessSubscription(optionSymbol, type, false, false);
        }
        else
        {
            ProcessSubscription(symbol, type, false);
        }
    }

    /// <summary>
    /// isSubs picks subscribe or unsubscribe, and allowInnerSubs permits the extra Daybar step. The
    /// stream name is the topic, a dot and the symbol id, so Daybar, MarkPrice and IndexPrice on
    /// one symbol share one tickers name.
    /// </summary>
    private void ProcessSubscription(BybitSymbol symbol, BybitSubscriptionType type, bool isSubs, bool allowInnerSubs = true)
    {
        var topic = GetTopicType(type, symbol);
        var name = new StringBuilder().Append(topic).Append('.').Append(symbol.BybitSymbolId).ToString();

        bool needSubscribeDaybarManually, needInteractWithConnection;

        var metadata = new StreamMetadata
        {
            Topic = topic,
            Name = name
        };

        if (isSubs)
        {
            if(!subscribersCache.TryGetValue(symbol, out var subscriber))
            {
                subscribersCache[symbol] = subscriber = new BybitSubscriber(symbol);
            }

            // Evaluated before AddSubscription, so it tells whether Daybar existed before this
            // call; for a Daybar request the recursive call finds it present and stops.
            needSubscribeDaybarManually = allowInnerSubs && !subscriber.ContainsSubscription(BybitSubscriptionType.Daybar);
            // Only a name that no type uses yet needs a connection subscribe; for example,
            // MarkPrice after Daybar reuses the existing tickers stream.
            needInteractWithConnection = !subscriber.ContainsStream(name);

            subscriber.AddSubscription(type, metadata);

            subscribersByStreamsMapper[name] = subscriber;
        }
        else
        {
            if (!subscribersCache.TryGetValue(symbol, out var subscriber))
            {
                return;
            }

            subscriber.RemoveSubscription(type, metadata);

            // The name is removed from routing only once no other type still uses this stream,
            // so messages for the remaining types keep being routed.
            if (!subscriber.ContainsStream(name))
            {
                _ = subscribersByStreamsMapper.TryRemove(name, out _);
            }

            // SubscriptionsCount counts streams, so removing Quote from a symbol holding Quote and
            // Daybar leaves one stream, and this triggers unsubscribing Daybar as well.
            needSubscribeDaybarManually = allowInnerSubs && subscriber.ContainsSubscription(BybitSubscriptionType.Daybar)
                && subscriber.SubscriptionsCount == 1;

            needInteractWithConnection = !subscriber.ContainsStream(name);

            // A symbol with no types left is evicted and disposed, so a later Subscribe builds a
            // fresh subscriber.
            if (!subscriber.HasSubscriptions)
            {
                _ = subscribersCache.TryRemove(symbol, out _);
                subscriber.Dispose();
            }
        }

        // Runs after the maps are updated, so a message arriving right after the connection
        // subscribe can already be routed.
        if (needInteractWithConnection)
        {
            StreamMetadata[] meta = [ metadata ];
            if (isSubs) Manager.Subscribe(Listener, meta);
            else Manager.Unsubscribe(Listener, meta);
        }

        //nested subscription
        if (needSubscribeDaybarManually)
        {
            //recursive call to avoid copy paste logic by adding new subscription or removing current
            //allowInnerSubs = true because we will check in recursive call whether daybar subscription also exist to unsubscribe or this symbol should not be processed
            ProcessSubscription(symbol, BybitSubscriptionType.Daybar, isSubs);
        }
    }

    protected override void Listener_OnMessageReceived(StreamMetadata meta, object message)
    {
        // Messages whose stream name has no subscriber, such as ones arriving after an
        // unsubscribe, are dropped.
        if(subscribersByStreamsMapper.TryGetValue(meta.Name, out var sub))
        {
            OnMessageReceived?.Invoke(this, sub, meta, message);
        }
    }

    /// <summary>
    /// Option quotes come from tickers, order book depth depends on the symbol type, and types not
    /// listed give null.
    /// </summary>
    protected virtual string? GetTopicType(BybitSubscriptionType type, BybitSymbol symbol) => type switch
    {
        BybitSubscriptionType.Last => "publicTrade",
        BybitSubscriptionType.Quote => symbol.Type == BybitSymbolType.Option ? "tickers" : "orderbook.1",
        BybitSubscriptionType.OrderBook => symbol.Type switch
        {
            BybitSymbolType.Option => "orderbook.100",
            BybitSymbolType.Spot => "orderbook.50",
            _ => "orderbook.200"
        },
        BybitSubscriptionType.Daybar
        or BybitSubscriptionType.MarkPrice
        or BybitSubscriptionType.IndexPrice
        or BybitSubscriptionType.OptionUnderlyingPrice => "tickers",
        _ => null
    };

    /// <summary>
    /// Lets code working on an underlier's subscriber find the index symbol it was subscribed for.
    /// </summary>
    internal bool TryGetIndexByUnderlier(BybitSymbol symbol, out BybitIndexSymbol indexSymbol) => indexSymbolsByUnderlierCache.TryGetValue(symbol, out indexSymbol);

    internal bool TryGetUnderlierByOption(BybitSymbol symbol, out BybitSymbol underlier) => underlierByOptionSymbol.TryGetValue(symbol, out underlier);
}
