/*
 * Spot REST and websocket client. REST calls fetch instruments, candles, trades and tickers.
 * Subscriptions map channel types to channel names, and incoming channel messages are parsed into
 * ticker, trade and quote updates that are raised as events. Every spot symbol subscription also
 * adds an incremental quote subscription, and every unsubscription removes it, before the base
 * class handles the change. REST queries return empty arrays when the response has no data and
 * pass the response message out through an out parameter.
 */
using System;
using System.Threading;
using CryptoComVendor.API.Enums;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using Core;

namespace Clients;
class SpotApiClient : ApiClient
{
    /// <summary>
    /// Raised once per element of a parsed ticker update array, together with the subscription's
    /// symbol; the trade and quote events below follow the same pattern.
    /// </summary>
    internal event TickerHandler TickerReceived;
    internal event TradeHandler TradeReceived;
    internal event QuoteHandler QuoteReceived;
    
    public SpotApiClient(ClientSettings settings) 
        : base(settings)
    { }
    
    public SpotApiClient(string url, string certificatePath, ClientSettings settings) 
        : base(url, certificatePath, settings)
    { }

    internal SpotInstrument[] GetInstruments(CancellationToken cancellationToken, out string result)
    {
        var request = this.SendRequest<DataResponse<SpotInstrument[]>>(Endpoints.RestAPI + a.o.냛(), cancellationToken);
        result = request.Message;
        return request.Result?.Data ?? new SpotInstrument[0];
    }
    
    internal CandleItem[] GetCandles(SpotInstrument item, CryptoComPeriod period, DateTime from, DateTime to, int count, CancellationToken cancellationToken, out string result)
    {
        // Unlike the derivatives candle request, this one sends both a start and an end time, each
        // in Unix milliseconds. It identifies the instrument by Id rather than by name.
        var node = string.Concat(
            Endpoints.RestAPI, 
            a.o.낧(), 
            a.o.냲(), 
            item.Id,a.o.넂(),
            a.o.냏(), period.GetEnumMember(), a.o.넂(),
            a.o.널(), count, a.o.넂(),
            a.o.냢(), from.ToUnixMilliseconds(), a.o.넂(),
            a.o.냙(), to.ToUnixMilliseconds());
        
        var request = this.SendRequest<DataResponse<CandleItem[]>>(node, cancellationToken);
        result = request.Message;
        return request.Result?.Data ?? new CandleItem[0];
    }

    internal RestTrade[] GetTrades(SpotInstrument item, CancellationToken cancellationToken, out string result)
    {
        // The instrument Id is appended directly after the endpoint pieces with no separator or
        // escaping added here.
        var request = this.SendRequest<DataResponse<RestTrade[]>>(Endpoints.RestAPI + a.o.넅() + item.Id, cancellationToken);
        result = request.Message;
        return request.Result?.Data ?? new RestTrade[0];
    }
    
    internal RestTicker[] GetTickers(SpotInstrument item, CancellationToken cancellationToken, out string result)
    {
        var request = this.SendRequest<DataResponse<RestTicker[]>>(Endpoints.RestAPI + a.o.냑() + item.Id, cancellationToken);
        result = request.Message;
        return request.Result?.Data ?? new RestTicker[0];
    }
    
    /// <summary>
    /// Thin wrappers that fix the channel type and pass the incremental flag through unchanged to
    /// Subscribe and Unsubscribe.
    /// </summary>
    internal void SubscribeTicker(SpotSymbol item, bool incremental = false) => Subscribe(item, ChannelType.Ticker, incremental);
    internal void SubscribeTrades(SpotSymbol item, bool incremental = false) => Subscribe(item, ChannelType.Trade, incremental);
    internal void SubscribeQuotes(SpotSymbol item, bool incremental = false) => Subscribe(item, ChannelType.Quote, incremental);
    internal void UnsubscribeTicker(SpotSymbol item, bool incremental = false) => Unsubscribe(item, ChannelType.Ticker, incremental);
    internal void UnsubscribeTrades(SpotSymbol item, bool incremental = false) => Unsubscribe(item, ChannelType.Trade, incremental);
    internal void UnsubscribeQuotes(SpotSymbol item, bool incremental = false) => Unsubscribe(item, ChannelType.Quote, incremental);
    
    protected override void OnSymbolSubscribed(SymbolSubscription subscription)
    {
        // Only spot symbols get the extra quote channel; other symbol kinds go straight to the
        // base handling.
        if (subscription.Symbol is SpotSymbol item)
            SubscribeQuotes(item, true);
        
        base.OnSymbolSubscribed(subscription);
    }
    
    protected override void OnSymbolUnsubscribed(SymbolSubscription subscription)
    {
        if (subscription.Symbol is SpotSymbol item)
            UnsubscribeQuotes(item, true);
        
        base.OnSymbolUnsubscribed(subscription);
    }
    
    protected override string GetChannelName(VendorSymbol item, ChannelType channel)
    {
        switch (channel)
        {
            // DepthBook and Book use the same prefix and Id; DepthBook adds a trailing piece, so
            // the two channel names differ only in that ending.
            case ChannelType.DepthBook: return a.o.냟() + item.Id + a.o.나();
            case ChannelType.Ticker: return a.o.넍() + item.Id;
            case ChannelType.Trade: return a.o.냅() + item.Id;
            case ChannelType.Book: return a.o.냟() + item.Id;
            case ChannelType.Quote: return a.o.낞() + item.Id;
            default:
                // Channel types not listed here fall back to the base class naming.
                return base.GetChannelName(item, channel);
        }
    }
   
    protected override void ProcessChannelMessage(SymbolSubscription subscription, string n, JObject json)
    {
        // Dispatches on the channel name n. Each branch reads the same token from the message and
        // converts it to an array of the matching update type.
        if (n == a.o.낮())
        {
            var updates = ((JToken)json).SelectToken(a.o.냝())?.ToObject<TickerUpdate[]>();
            // If the token is missing, SelectToken gives null and no event is raised. With no
            // handlers attached, the null-conditional Invoke skips the call.
            if (updates != null)
                foreach (var u in updates)
                    TickerReceived?.Invoke(subscription.Symbol, u);
        }
        else if (n == a.o.낒낿())
        {
            var updates = ((JToken)json).SelectToken(a.o.냝())?.ToObject<TradeUpdate[]>();
            if (updates != null)
                foreach (var u in updates)
                    TradeReceived?.Invoke(subscription.Symbol, u);
        }
        else if (n == a.o.낒낒())
        {
            var updates = ((JToken)json).SelectToken(a.o.냝())?.ToObject<QuoteUpdate[]>();
            if (updates != null)
                foreach (var u in updates)
                    QuoteReceived?.Invoke(subscription.Symbol, u);
        }
        else
        {
            // Names that match none of the branches are handed to the base class unchanged.
            base.ProcessChannelMessage(subscription, n, json);
        }
    }
}
