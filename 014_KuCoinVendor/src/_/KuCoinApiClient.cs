/*
 * Keeps a public socket and, when credentials are given, a private socket; it tracks per-symbol
 * subscriptions, routes incoming socket messages to handler delegates, and sends REST requests
 * whose JSON replies are read into ApiResult<T>. Every subscribe and unsubscribe call goes through
 * one protected method that updates subscriptionsBySymbol, and the send step keys
 * subscriptionsByTopic by each request's topic so public messages can be matched back to their
 * SymbolSubscription. Connect passes OnPublicMessage and OnPrivateMessage to the sockets' 낿, and
 * disconnect passes them to 낒, detaches every subscription's level-2 callbacks and clears both
 * maps. Topic request building, quote and snapshot parsing, history loading and private-message
 * handling are virtual here and either throw, return null or default, or do nothing, so a subclass
 * supplies them. Signed requests build a new HttpClient per call, with header values derived from
 * the key, secret, passphrase and a timestamp.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;

namespace 납;

internal abstract class KuCoinApiClient : 냬.냬냧, 냬.냬넑
{
    private const int RateLimitStatusCode = 429;

    /// <summary>
    /// Set once from the constructor argument; supplies the RestAPI base URL and the three subject
    /// names that the public dispatcher compares against.
    /// </summary>
    protected readonly 냬.냬낓 냒냏;
    protected 냬.냬낹 냒냢;

    /// <summary>
    /// Shared client used only by the unsigned GET and POST helpers; signed calls put their headers
    /// on DefaultRequestHeaders, so each signed call builds and disposes its own client instead,
    /// leaving this one without those headers.
    /// </summary>
    protected readonly HttpClient 냒널;
    /// <summary>
    /// Reads response streams, while serializerSettings writes request bodies; both ignore nulls,
    /// so null members are left out of outgoing JSON.
    /// </summary>
    private readonly JsonSerializer serializer;
    private readonly JsonSerializerSettings serializerSettings;

    private readonly string apiKey;
    private readonly string apiSecret;
    private readonly string apiPassphrase;
    /// <summary>
    /// Becomes true only through the four-argument constructor; it decides whether the private
    /// socket is connected, disconnected and counted by IsConnected.
    /// </summary>
    private readonly bool hasCredentials;

    /// <summary>
    /// Both maps hold the same SymbolSubscription objects: this one is keyed by SymbolId for
    /// subscribe calls and price lookups, the other by topic string for routing incoming messages.
    /// </summary>
    private readonly IDictionary<string, SymbolSubscription> subscriptionsBySymbol;
    private readonly IDictionary<string, SymbolSubscription> subscriptionsByTopic;

    /// <summary>
    /// The two sockets are built with the same arguments except the third, which is true for the
    /// public one and false for the private one.
    /// </summary>
    private readonly 냬.냬냜 publicSocket;
    private readonly 냬.냬냜 privateSocket;

    /// <summary>
    /// Each handler field stays null until something is added, and every invoke site uses ?. so an
    /// event with no listeners is skipped.
    /// </summary>
    private 냬.냬낵? tradeHandler;
    private 냬.냬났? quoteHandler;
    private 냬.냬낡? snapshotHandler;
    private 냬.냬낢? messageHandler;
    private 냬.냬낲? level2UpdateHandler;
    private 냬.냬낕? level2ItemHandler;

    /// <summary>
    /// Adds a trade listener without a lock: it reads the current delegate, combines it with value,
    /// and CompareExchange stores the result only if the field still holds the value read; if
    /// another thread changed it in between, the loop repeats with the fresh delegate, so no
    /// concurrent add or remove is lost.
    /// </summary>
    internal void 낿(냬.냬낵 value)
    {
        냬.냬낵
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = tradeHandler;
            calculated = before + value;
            combined = Interlocked.CompareExchange(ref tradeHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Removal counterpart using the same retry loop; subtracting a delegate that is not in the
    /// list leaves the field unchanged, and removing the last one sets it to null.
    /// </summary>
    internal void 낒(냬.냬낵 value)
    {
        냬.냬낵
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = tradeHandler;
            calculated = before - value;
            combined = Interlocked.CompareExchange(ref tradeHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap add, applied to quoteHandler.
    /// </summary>
    internal void 낿(냬.냬났 value)
    {
        냬.냬났
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = quoteHandler;
            calculated = before + value;
            combined = Interlocked.CompareExchange(ref quoteHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap removal, applied to quoteHandler.
    /// </summary>
    internal void 낒(냬.냬났 value)
    {
        냬.냬났
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = quoteHandler;
            calculated = before - value;
            combined = Interlocked.CompareExchange(ref quoteHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap add, applied to snapshotHandler.
    /// </summary>
    internal void 낿(냬.냬낡 value)
    {
        냬.냬낡
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = snapshotHandler;
            calculated = before + value;
            combined = Interlocked.CompareExchange(ref snapshotHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap removal, applied to snapshotHandler.
    /// </summary>
    internal void 낒(냬.냬낡 value)
    {
        냬.냬낡
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = snapshotHandler;
            calculated = before - value;
            combined = Interlocked.CompareExchange(ref snapshotHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap add, applied to messageHandler, which receives both socket status text
    /// and level-2 builder messages.
    /// </summary>
    internal void 낿(냬.냬낢 value)
    {
        냬.냬낢
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = messageHandler;
            calculated = before + value;
            combined = Interlocked.CompareExchange(ref messageHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap removal, applied to messageHandler.
    /// </summary>
    internal void 낒(냬.냬낢 value)
    {
        냬.냬낢
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = messageHandler;
            calculated = before - value;
            combined = Interlocked.CompareExchange(ref messageHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap add, applied to level2UpdateHandler.
    /// </summary>
    internal void 낿(냬.냬낲 value)
    {
        냬.냬낲
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = level2UpdateHandler;
            calculated = before + value;
            combined = Interlocked.CompareExchange(ref level2UpdateHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap removal, applied to level2UpdateHandler.
    /// </summary>
    internal void 낒(냬.냬낲 value)
    {
        냬.냬낲
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = level2UpdateHandler;
            calculated = before - value;
            combined = Interlocked.CompareExchange(ref level2UpdateHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap add, applied to level2ItemHandler.
    /// </summary>
    internal void 낿(냬.냬낕 value)
    {
        냬.냬낕
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = level2ItemHandler;
            calculated = before + value;
            combined = Interlocked.CompareExchange(ref level2ItemHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    /// <summary>
    /// Same compare-and-swap removal, applied to level2ItemHandler.
    /// </summary>
    internal void 낒(냬.냬낕 value)
    {
        냬.냬낕
            before, // Value holding the previous reference to event subscribers list
            combined, // Value holding result after sucessful exchange
            calculated; // Value holding reference to event subscribers list we calculate on each step of transation

        do
        {
            before = level2ItemHandler;
            calculated = before - value;
            combined = Interlocked.CompareExchange(ref level2ItemHandler, calculated, before);
        } while (!ReferenceEquals(combined, before));
    }

    #region Constructors

    /// <param name="environment">Environment.</param>
    public KuCoinApiClient(냬.냬낓 environment)
    {
        냒냏 = environment;
        냒냢 = new();
        // Both sockets get this instance as their last argument, so they are created here even
        // though the private one is used only with credentials.
        publicSocket = new(1, 300, true, this);
        privateSocket = new(1, 300, false, this);
        subscriptionsBySymbol = new Dictionary<string, SymbolSubscription>();
        subscriptionsByTopic = new Dictionary<string, SymbolSubscription>();
        냒널 = new();
        serializerSettings = new() { NullValueHandling = NullValueHandling.Ignore };
        serializer = new() { NullValueHandling = serializerSettings.NullValueHandling };
    }

    /// <param name="key">Key.</param>
    /// <param name="secret">Secret.</param>
    /// <param name="passphrase">Passphrase.</param>
    /// <param name="environment">Environment.</param>
    public KuCoinApiClient(string key, string secret, string passphrase, 냬.냬낓 environment) : this(environment)
    {
        // The chained constructor runs first, so the sockets, maps and serializers already exist
        // when the credentials are stored.
        apiKey = key;
        apiSecret = secret;
        apiPassphrase = passphrase;
        hasCredentials = true;
    }

    #endregion

    #region Connectivity

    internal bool IsConnected
    {
        // Without credentials only the public socket counts; with credentials both must report
        // connected, for example public up and private down gives false.
        get => publicSocket != null && publicSocket.IsConnected && (!hasCredentials || privateSocket.IsConnected);
    }

    /// <summary>
    /// Falls back to a zero TimeSpan when there is no public socket.
    /// </summary>
    internal TimeSpan RoundTripTime => publicSocket?.RoundTripTime ?? default;

    /// <summary>
    /// The public socket is handled first, then the private one only with credentials; the hook 낒()
    /// runs only when IsConnected is true after both, and the return value is IsConnected again.
    /// </summary>
    internal virtual bool 낿(CancellationToken token, out string error)
    {
        publicSocket.낿(OnPublicMessage);
        publicSocket.낿(token, out error);

        if (hasCredentials)
        {
            privateSocket.낿(OnPrivateMessage);
            privateSocket.낿(token, out error);

            if (IsConnected)
            {
                낒();
            }
        }

        return IsConnected;
    }

    /// <summary>
    /// Mirrors connect in reverse: callbacks are passed to 낒 before each socket's 낿(), then every
    /// subscription is detached from its level-2 builder before both maps are cleared, so a later
    /// subscribe creates new entries.
    /// </summary>
    internal virtual void 낿()
    {
        if (publicSocket != null)
        {
            publicSocket.낒(OnPublicMessage);
            publicSocket?.낿();
        }

        if (hasCredentials && privateSocket != null)
        {
            privateSocket.낒(OnPrivateMessage);
            privateSocket.낿();
        }

        if (subscriptionsBySymbol != null)
        {
            foreach (var value in subscriptionsBySymbol.Values)
            {
                DetachLevel2(value);
            }

            subscriptionsBySymbol.Clear();
        }

        subscriptionsByTopic?.Clear();
    }

    #endregion
    #region Subscriptions

    /// <summary>
    /// The six wrappers differ only in type and direction: 낿, 낒 and 낭 subscribe to 넊냙, 넊넅 and 넊낞,
    /// while 넌, 냶 and 냎 unsubscribe from them, all with cascade on.
    /// </summary>
    internal void 낿(ApiSymbol symbol)
        => 낿(symbol, 냬.냬넇.넊냙, true, true);

    internal void 낒(ApiSymbol symbol)
        => 낿(symbol, 냬.냬넇.넊넅, true, true);

    internal void 낭(ApiSymbol symbol)
        => 낿(symbol, 냬.냬넇.넊낞, true, true);

    internal void 넌(ApiSymbol symbol)
        => 낿(symbol, 냬.냬넇.넊냙, false, true);

    internal void 냶(ApiSymbol symbol)
        => 낿(symbol, 냬.냬넇.넊넅, false, true);

    internal void 냎(ApiSymbol symbol)
        => 낿(symbol, 냬.냬넇.넊낞, false, true);

    /// <summary>
    /// A symbol with no entry gets a new SymbolSubscription that is stored and attached to level-2
    /// callbacks before anything else. Subscribing returns early when value.낿(type) is true;
    /// otherwise the cascade flag is set only if cascade is on and Count is 0 before value.낒(type).
    /// Unsubscribing returns early when value.낿(type) is false; the flag is set only if value.낿(넊냑)
    /// is true and Count is 1 after value.낭(type), and the entry is dropped once Count is 0. When
    /// the flag is set, the method re-enters itself for 넊냑 with cascade off, which stops further
    /// recursion.
    /// </summary>
    protected void 낿(ApiSymbol symbol, 냬.냬넇 type, bool subscribe, bool cascade = true)
    {
        if (!subscriptionsBySymbol.TryGetValue(symbol.SymbolId, out var value))
        {
            subscriptionsBySymbol[symbol.SymbolId] = value = new(symbol, this);
            AttachLevel2(value);
        }

        bool values;

        if (subscribe) //Add
        {
            if (value.낿(type)) //If subscribed
            {
                return;
            }

            values = cascade && value.Count == 0;
            value.낒(type);
            낿(value, type);
        } //Add
        else //Remove
        {
            if (!value.낿(type))
            {
                return;
            } //If subscribed

            value.낭(type);
            낒(value, type);
            values = cascade && value.낿(냬.냬넇.넊냑) && value.Count == 1; //Check if all connections are closed

            if (value.Count == 0)
            {
                subscriptionsBySymbol.Remove(symbol.SymbolId);
                DetachLevel2(value);
            }
        } //Remove

        // The request is sent after the map updates on both paths, including when the entry has
        // just been removed.
        낿(value, symbol, type, subscribe);

        if (values)
        {
            낿(symbol, 냬.냬넇.넊냑, subscribe, false);
        }
    }

    /// <summary>
    /// Gets the request from the builder overload, then adds or removes its topic in
    /// subscriptionsByTopic before handing it to publicSocket.낿; a second subscription whose
    /// request has the same Topic replaces the earlier map entry.
    /// </summary>
    protected virtual void 낿(SymbolSubscription subscription, ApiSymbol symbol, 냬.냬넇 type, bool subscribe)
    {
        var values = 낿(symbol, type, subscribe);

        if (subscribe)
        {
            subscriptionsByTopic[values.Topic] = subscription;
        }
        else
        {
            subscriptionsByTopic.Remove(values.Topic);
        }

        publicSocket.낿(values);
    }

    /// <summary>
    /// Throws for every type in the base class, so any override must return a request for each type
    /// it is asked to send.
    /// </summary>
    protected virtual 납납 낿(ApiSymbol symbol, 냬.냬넇 type, bool subscribe) => throw new ArgumentOutOfRangeException($"{a.ai.냢()}{type}");

    /// <summary>
    /// Hook called once from connect, only after both sockets report connected; empty here.
    /// </summary>
    protected virtual void 낒()
    {
    }

    /// <summary>
    /// Requests passed here go to the private socket, unlike the subscription send above, which
    /// uses the public one.
    /// </summary>
    protected virtual void 낿(납납 request)
        => privateSocket.낿(request);

    /// <summary>
    /// Builder for private-channel requests: the subscribe flag goes to the constructor and the
    /// topic becomes BaseTopic, with batching turned off.
    /// </summary>
    protected 납납 낿(bool subscribe, string topic) => new(subscribe)
    {
        BaseTopic = topic,
        PrivateChannel = true,
        IsBatchSupported = false,
    };

    /// <summary>
    /// Hook called from the subscribe path right after value.낒(type); empty here.
    /// </summary>
    internal virtual void 낿(SymbolSubscription subscription, 냬.냬넇 type)
    {
    }

    /// <summary>
    /// Hook called from the unsubscribe path right after value.낭(type); empty here.
    /// </summary>
    internal virtual void 낒(SymbolSubscription subscription, 냬.냬넇 type)
    {
    }

    #endregion

    #region Data

    /// <summary>
    /// The base version returns null with an error text from a.ai.냙(), so callers must check for
    /// null before use.
    /// </summary>
    internal virtual FuturesCandle[] 낿(ApiSymbol symbol, 냬.냬냃 period, DateTime from, DateTime to, CancellationToken token,
        out string error)
    {
        error = a.ai.냙();
        return null;
    }

    /// <summary>
    /// Same null-plus-error default as the candle loader.
    /// </summary>
    internal virtual 납낷[] 낿(ApiSymbol symbol, DateTime from, DateTime to, CancellationToken token, out string error)
    {
        error = a.ai.냙();
        return null;
    }

    /// <param name="token">Token to cancel operation</param>
    internal virtual CancelOrderResponse 낒(string orderId, CancellationToken token)
    {
        // Sends a signed DELETE to RestAPI + a.ai.넅() + orderId, with the id appended to the path
        // unchanged. OrderIds is null when Data is null, and after a caught exception only the
        // message text is carried.
        var before = this.넌<CancelOrderResponse>(냒냏.RestAPI + a.ai.넅() + orderId, token);
        return new()
        {
            ErrorMessage = before.FormattedMessage,
            ErrorCode = before.Code,
            OrderIds = before.Data?.OrderIds
        };
    }

    /// <summary>
    /// Delegates to 낒 with the same arguments.
    /// </summary>
    internal virtual CancelOrderResponse 낿(string orderId, CancellationToken token)
    {
        return 낒(orderId, token);
    }

    /// <summary>
    /// Same null-plus-error default as the other loaders.
    /// </summary>
    public virtual OrderBookSnapshot 낿(ApiSymbol symbol, CancellationToken token, out string error)
    {
        error = a.ai.냙();
        return null;
    }

    /// <summary>
    /// Both branches POST an empty JSON body: the public one through the unsigned helper and the
    /// other through the signed helper with no partner; a missing Data is replaced by a new
    /// instance, so the return is never null.
    /// </summary>
    public 납냂 낿(CancellationToken token, bool isPublic, out string error)
    {
        ApiResult<납냂> before;

        if (isPublic)
        {
            before = this.낿<납냂>(냒냏.RestAPI + a.ai.냑(), null, token);
        }
        else
        {
            before = this.낿<납냂>(냒냏.RestAPI + a.ai.나(), null, token, null);
        }

        error = before.FormattedMessage;
        return before.Data ?? new();
    }

    /// <summary>
    /// Reads the last stored quote for the symbol: side equal to default picks BestAsk, any other
    /// side picks BestBid. With no entry or no quote it returns false and NaN.
    /// </summary>
    internal bool 낿(ApiSymbol symbol, 냬.PositionSide side, out double price)
    {
        if (subscriptionsBySymbol.TryGetValue(symbol.SymbolId, out var value) && value.LastQuote != null)
        {
            price = side == default ? value.LastQuote.BestAsk.Value : value.LastQuote.BestBid.Value;
            return true;
        }

        price = double.NaN;
        return false;
    }

    /// <summary>
    /// Same lookup using the stored Mark; without an entry or mark it returns false and NaN.
    /// </summary>
    internal bool 낿(ApiSymbol symbol, out double price)
    {
        if (subscriptionsBySymbol.TryGetValue(symbol.SymbolId, out var value) && value.Mark != null)
        {
            price = value.Mark.MarkPrice.Value;
            return true;
        }

        price = double.NaN;
        return false;
    }

    #endregion

    #region Callbacks

    /// <param name="message">Received object.</param>
    private void OnPublicMessage(JObject message)
    {
        // The message kind is read as a string from the token at a.ai.날(), and only two kinds are
        // handled; every other kind is ignored.
        var s = message.SelectToken(a.ai.날())?.Value<string>();

        switch (s)
        {
            case var _ when s == a.ai.넍():
            {
                var before = message.SelectToken(a.ai.낞())?.ToString();

                if (before != null)
                {
                    // Text is built as "[second] first" when both tokens exist, for example "abc"
                    // and "def" give "[abc] def"; with only the first token it is passed on
                    // unchanged.
                    var stringBuilder = new StringBuilder();
                    var after = message.SelectToken(a.ai.낮())?.ToString();

                    if (after != null)
                    {
                        stringBuilder.Append('[').Append(after).Append(']').Append(' ');
                    }

                    stringBuilder.Append(before);
                    messageHandler?.Invoke(stringBuilder.ToString());
                }

                break;
            }

            case var _ when s == a.ai.냅():
            {
                // Both the subject and topic strings must be present; a message missing either, or
                // whose topic is not in subscriptionsByTopic, is dropped.
                var after = message.SelectToken(a.ai.낒낿())?.Value<string>();
                if (after == null) return;
                var before = message.SelectToken(a.ai.낒낒())?.Value<string>();
                if (before == null) return;

                if (!subscriptionsByTopic.TryGetValue(before, out var value))
                {
                    return;
                }

                낿(value, before, after, message);
                break;
            }
            default:
                return;
        }
    }

    /// <summary>
    /// Picks the parser by comparing the subject with the environment's three names; a subject
    /// matching none of them is ignored. Quotes and snapshots are forwarded only when the parse
    /// result is non-null and subscription.낿(before) returns true.
    /// </summary>
    protected virtual void 낿(SymbolSubscription subscription, string topic, string subject, JObject message)
    {
        if (subject == 냒냏.LastTradeSubjectName)
        {
            var before = 냶(message);

            if (before != null)
            {
                tradeHandler?.Invoke(subscription.Symbol, before);
            }
        }
        else if (subject == 냒냏.QuoteSubjectName)
        {
            var before = 낿(message);

            if (before != null && subscription.낿(before))
            {
                quoteHandler?.Invoke(subscription.Symbol, before);
            }
        }
        else if (subject == 냒냏.SnapshotSubjectName)
        {
            var before = 낒(message);
            // Read before subscription.낿(before) runs, so the flag passed as the handler's third
            // argument reflects LastSnapshot as it was before that call.
            var values = subscription.LastSnapshot == null;

            if (before != null && subscription.낿(before))
            {
                snapshotHandler?.Invoke(subscription.Symbol, before, values);
            }
        }
    }

    /// <param name="message">Received object.</param>
    private void OnPrivateMessage(JObject message)
    {
        // Same kind check as the public callback; the status branch below builds the same
        // "[second] first" text.
        var s = message.SelectToken(a.ai.날())?.Value<string>();

        switch (s)
        {
            case var _ when s == a.ai.넍():
            {
                var before = message.SelectToken(a.ai.낞())?.ToString();

                if (before != null)
                {
                    var stringBuilder = new StringBuilder();
                    var after = message.SelectToken(a.ai.낮())?.ToString();

                    if (after != null)
                    {
                        stringBuilder.Append('[').Append(after).Append(']').Append(' ');
                    }

                    stringBuilder.Append(before);
                    messageHandler?.Invoke(stringBuilder.ToString());
                }

                break;
            }

            case var _ when s == a.ai.냅():
            {
                var after = message.SelectToken(a.ai.낒낿())?.Value<string>();
                if (after == null) return;
                var before = message.SelectToken(a.ai.낒낒())?.Value<string>();
                if (before == null) return;

                // Unlike the public path, there is no topic lookup here: topic and subject go
                // straight to the virtual handler, which is empty in this class.
                낿(before, after, message);
                break;
            }
            default:
                return;
        }
    }

    protected virtual void 낿(string topic, string subject, JObject message)
    {
    }

    /// <summary>
    /// The three forwarders below are the callbacks attached to each subscription's level-2
    /// builder; they pass data through to the matching handler field.
    /// </summary>
    private void OnLevel2Item(ApiSymbol symbol, OrderBookLevel item)
    {
        level2ItemHandler?.Invoke(symbol, item);
    }

    private void OnLevel2Update(ApiSymbol symbol,
        IEnumerable<OrderBookLevel> bids, IEnumerable<OrderBookLevel> asks)
    {
        level2UpdateHandler?.Invoke(symbol, bids, asks);
    }

    private void OnLevel2Message(string message)
    {
        messageHandler?.Invoke(message);
    }

    #endregion

    #region HTTP Requests

    /// <param name="url">url.</param>
    /// <param name="token">Token to cancel operation.</param>
    protected ApiResult<T> 낿<T>(string url, CancellationToken token, bool retryOnRateLimit = false)
        => Send<T>(() =>
        {
            return 냒널.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, token)?.Result;
        }, token, retryOnRateLimit);

    /// <param name="body">Message body.</param>
    /// <param name="token">Token to cancel operation.</param>
    protected ApiResult<T> 낿<T>(string url, object? body, CancellationToken token)
        => Send<T>(() =>
        {
            // A null body is replaced by an empty anonymous object, so the server always receives
            // "{}" instead of no content.
            body ??= new { };
            using var before = new StringContent(JsonConvert.SerializeObject(body, serializerSettings), Encoding.UTF8,
                a.ai.낒냉());

            return 냒널.PostAsync(url, before, token)?.Result;
        }, token);

    /// <param name="url">url.</param>
    /// <param name="token">Token to cancel operation.</param>
    protected ApiResult<T> 낭<T>(string url, CancellationToken token)
        => Send<T>(() =>
        {
            // The signed client is disposed when the lambda returns; ResponseContentRead buffers
            // the whole body first, so Send can still read it afterwards.
            using var before = CreateSignedClient(url, HttpMethod.Get);

            return before.GetAsync(url, HttpCompletionOption.ResponseContentRead, token)?.Result;
        }, token);

    /// <param name="body">Message body.</param>
    /// <param name="token">Token to cancel operation.</param>
    protected ApiResult<T> 낿<T>(string url, object? body, CancellationToken token, 냬.냬낫? partner = null)
        => Send<T>(() =>
        {
            body ??= new { };
            // The serialized string is used both as the sent content and as the signed body, so
            // the signature always covers exactly the bytes sent.
            var before = JsonConvert.SerializeObject(body, serializerSettings);

            using var after = new StringContent(before, Encoding.UTF8, a.ai.낒냉());
            using var result = CreateSignedClient(url, HttpMethod.Post, before, partner);

            return result.PostAsync(url, after, token)?.Result;
        }, token);

    /// <param name="url">url.</param>
    /// <param name="token">Token to cancel operation.</param>
    protected ApiResult<T> 넌<T>(string url, CancellationToken token)
        => Send<T>(() =>
        {
            // Signed DELETE with no body, so the signature is computed with a null body.
            using var before = CreateSignedClient(url, HttpMethod.Delete);

            return before.DeleteAsync(url, token)?.Result;
        }, token);

    /// <summary>
    /// A 429 with the retry flag waits ten seconds and calls itself again, repeating for as long as
    /// 429 comes back. Any other status, success or not, is read as an ApiResult&lt;T&gt; body. On
    /// an exception a cancelled token yields an empty result with no log, and otherwise the error
    /// is logged and its message returned.
    /// </summary>
    private ApiResult<T> Send<T>(Func<HttpResponseMessage?>? request,
        CancellationToken token, bool retryOnRateLimit = false)
    {
        try
        {
            var before = request?.Invoke();

            if (retryOnRateLimit && before.StatusCode == HttpStatusCode.TooManyRequests) //Handle rate limit
            {
                Task.Delay(TimeSpan.FromSeconds(10)).Wait();
                return Send<T>(request, token, retryOnRateLimit);
            }

            using var after = before.Content.ReadAsStreamAsync().Result;
            using var result = new StreamReader(after);
            using var after1 = new JsonTextReader(result);
            var deserialize = serializer.Deserialize<ApiResult<T>>(after1);

            return deserialize;
        }
        catch (Exception exception)
        {
            if (token.IsCancellationRequested)
            {
                return new();
            }

            Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, a.ai.냎());
            return new() { Message = exception.Message };
        }
    }

    private HttpClient CreateSignedClient(string url, HttpMethod method, string? body = null, 냬.냬낫? partner = null)
    {
        // If the clock reads T milliseconds, both the signature input and the timestamp header use
        // T + 1000.
        var before =
            Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixMilliseconds() + 1000; //밀리세컨드(millisecond), msec
        // The signature value is computed by 냬.냬냈.낿 from the secret, the timestamp, the HTTP
        // method, the full URL and the body text; the passphrase header value comes from the
        // two-argument overload using the secret.
        var after = 냬.냬냈.낿(apiSecret, before, method, new Uri(url), body);
        var httpClient = new HttpClient();
        httpClient.DefaultRequestHeaders.Add(a.ai.낒낭(), apiKey);
        httpClient.DefaultRequestHeaders.Add(a.ai.낒넌(), after);
        httpClient.DefaultRequestHeaders.Add(a.ai.낒냶(), before.ToString());
        httpClient.DefaultRequestHeaders.Add(a.ai.낒냎(), 냬.냬냈.낿(apiSecret, apiPassphrase));
        httpClient.DefaultRequestHeaders.Add(a.ai.낒낰(), a.ai.낒낣());

        if (partner != null)
        {
            // Partner input is the timestamp, the partner name and the API key joined with no
            // separators, so T, N and K give "TNK"; it is signed with the partner key.
            var after1 =
                $"{before}{partner.Name}{apiKey}";
            var after2 = 냬.냬냈.낿(partner.Key, after1);
            httpClient.DefaultRequestHeaders.Add(a.ai.낒냯(), partner.Name);
            httpClient.DefaultRequestHeaders.Add(a.ai.낒냬(), after2);
        }

        return httpClient;
    }

    /// <summary>
    /// Pages through candles by time window. Results go into a SortedList keyed by Time, so a
    /// candle returned twice is stored once with the later copy kept, and the output is in
    /// ascending time order. Paging stops on a null or empty page or one shorter than pageSize; for
    /// example, with a pageSize of 100, pages of 100 and 40 give two calls. 넊널 moves from up to the
    /// newest time seen, and 넊냢 moves to back to the oldest.
    /// </summary>
    protected IList<FuturesCandle> 낿(Func<DateTime, DateTime, FuturesCandle[]> loader, DateTime from,
        DateTime to, int pageSize, 냬.냬냒 direction, CancellationToken token)
    {
        var before = new SortedList<DateTime, FuturesCandle>();
        var values = true;

        while (values)
        {
            var after = loader?.Invoke(from, to);
            if (after == null || after.Length == 0) break;

            foreach (var value in after)
            {
                before[value.Time] = value;
            }

            if (after.Length < pageSize) break;

            switch (direction)
            {
                case 냬.냬냒.넊널:
                    from = before.Keys[before.Count - 1];
                    break;
                case 냬.냬냒.넊냢:
                    to = before.Keys[0];
                    break;
            }
        }

        return before.Values;
    }

    /// <summary>
    /// Pages by number, starting at page 1 and asking next for CurrentPage + 1 while each page is
    /// full; for example, with a pageSize of 50, pages of 50, 50 and 12 give three calls and 112
    /// items. Cancellation or an empty page ends the loop, keeping what was collected.
    /// </summary>
    protected T[] 낿<T>(Func<int, Page<T>> loader,
        int pageSize, CancellationToken token)
    {
        var before = new List<T>();
        var values1 = 1;
        var values = true;

        while (values)
        {
            var after = loader?.Invoke(values1);

            if (after == null || token.IsCancellationRequested || after.Items == null || after.Items.Length == 0) break;
            before.AddRange(after.Items);
            values = after.Items.Length == pageSize;

            if (values)
            {
                values1 = after.CurrentPage + 1;
            }
        }

        return before.ToArray();
    }

    #endregion

    #region WebSocket

    /// <summary>
    /// Converts the token at a.ai.낞() to 납낷 and returns null when that token is missing, so the
    /// trade handler is skipped.
    /// </summary>
    protected virtual 납낷 냶(JObject message) => message.SelectToken(a.ai.낞())?.ToObject<납낷>();

    /// <summary>
    /// The base version returns default, so quotes reach the handler only when an override parses
    /// them.
    /// </summary>
    protected virtual 냬.냬낞 낿(JObject message) => default;

    /// <summary>
    /// Same default-returning base as the quote parser, for snapshots.
    /// </summary>
    protected virtual 냬.냬냅 낒(JObject message) => default;

    /// <summary>
    /// Called once when a symbol's entry is created; each callback is paired with the removal in
    /// DetachLevel2.
    /// </summary>
    private void AttachLevel2(SymbolSubscription subscription)
    {
        subscription.Level2Builder.낿(OnLevel2Update);
        subscription.Level2Builder.낿(OnLevel2Item);
        subscription.Level2Builder.낿(OnLevel2Message);
    }

    /// <summary>
    /// Removes the three callbacks and then calls subscription.낿(); runs when an entry is dropped
    /// and for every entry on disconnect.
    /// </summary>
    private void DetachLevel2(SymbolSubscription subscription)
    {
        subscription.Level2Builder.낒(OnLevel2Update);
        subscription.Level2Builder.낒(OnLevel2Item);
        subscription.Level2Builder.낒(OnLevel2Message);

        subscription.낿();
    }

    #endregion
}
