// The part's absent exchange client that QuavaBexMarketDataVendor drives, written from its calls. The exchange's own
// routes and channel names are hidden strings in this part (its obfuscated public API file), so the REST routes
// (markets, markets/{id}/trades, markets/{id}/candles, under the connection's Rest base) and the stream channels
// ("trades:{id}", "quotes:{id}", "orderbook:{id}") are this build's own. The stream runs through the part's
// WebSocketApiClient, authorised with the connection's public token.
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Text.Json;
using QuaroTro.API.Infrastructure;
using QuaroTro.API.Messages;
using QuaroTro.API.Models;
using QuaroTro.API.RequestBuilders;
using QuaroTro.VendorScaffolding.Credentials;
using TradingPlatform.BusinessLayer;

namespace QuaroTro.API
{
    internal class QuavaBexClient
    {
        private const string TradesChannel = "trades";
        private const string QuotesChannel = "quotes";
        private const string OrderBookChannel = "orderbook";
        private static readonly HttpClient http = new();
        // The models keep their times in fields, so fields are read too.
        private static readonly JsonSerializerOptions options = new() { IncludeFields = true };
        private readonly VendorCredentials credentials;
        private readonly ConcurrentDictionary<string, QuavaBexMarket> channelMarkets = new();
        private WebSocketApiClient socket;
        private QuavaBexTradeHandler tradeHandlers;
        private QuavaBexQuoteHandler quoteHandlers;
        private QuavaBexOrderBookHandler orderBookHandlers;
        private QuavaBexOrderBookHandler level2Handlers;
        private QuavaBexMarketInfoHandler marketInfoHandlers;
        private QuavaBexMessageHandler messageHandlers;

        internal QuavaBexClient(VendorCredentials credentials) => this.credentials = credentials;

        internal string ConnectionName => credentials.ConnectionName;
        internal bool IsConnected => socket?.State == WebSocket4Net.WebSocketState.Open;
        internal TimeSpan RoundTripTime { get; private set; }

        internal QuavaBexMarket[] GetMarkets(CancellationToken token, out string error)
        {
            using var builder = new QuavaBexPublicRequestBuilder(credentials.Rest + "/markets");
            return Get<QuavaBexMarket[]>(builder.Url, token, out error) ?? Array.Empty<QuavaBexMarket>();
        }

        internal QuavaBexTrade[] GetTrades(QuavaBexMarket market, DateTime from, DateTime to, CancellationToken token, out string error)
        {
            using var builder = new QuavaBexPublicRequestBuilder(credentials.Rest + "/markets/" + market.Id + "/trades")
                .AddOrUpdateParameter("start_time", new DateTimeOffset(from).ToUnixTimeMilliseconds())
                .AddOrUpdateParameter("end_time", new DateTimeOffset(to).ToUnixTimeMilliseconds());
            return Get<QuavaBexTrade[]>(builder.UrlAndQuery, token, out error) ?? Array.Empty<QuavaBexTrade>();
        }

        internal QuavaBexCandle[] GetCandles(QuavaBexMarket market, DateTime from, DateTime to, string period, CancellationToken token, out string error)
        {
            using var builder = new QuavaBexPublicRequestBuilder(credentials.Rest + "/markets/" + market.Id + "/candles")
                .AddOrUpdateParameter("period", period)
                .AddOrUpdateParameter("start_time", new DateTimeOffset(from).ToUnixTimeSeconds())
                .AddOrUpdateParameter("end_time", new DateTimeOffset(to).ToUnixTimeSeconds());
            return Get<QuavaBexCandle[]>(builder.UrlAndQuery, token, out error) ?? Array.Empty<QuavaBexCandle>();
        }

        private T Get<T>(string url, CancellationToken token, out string error) where T : class
        {
            error = null;
            try
            {
                var watch = Stopwatch.StartNew();
                using var response = http.GetAsync(url, token).Result;
                RoundTripTime = watch.Elapsed;
                var body = response.Content.ReadAsStringAsync(token).Result;
                using var document = JsonDocument.Parse(body);
                if (!response.IsSuccessStatusCode || !document.RootElement.TryGetProperty("result", out var result))
                {
                    error = document.RootElement.TryGetProperty("error", out var e) ? e.ToString() : response.ReasonPhrase;
                    return null;
                }
                return result.Deserialize<T>(options);
            }
            catch (Exception ex)
            {
                error = ex.GetBaseException().Message;
                return null;
            }
        }

        internal virtual bool Connect(CancellationToken token, out string error)
        {
            socket = new WebSocketApiClient(credentials.Ws);
            socket.DataReceived += OnData;
            socket.ErrorOccurred += message => messageHandlers?.Invoke(message);
            try
            {
                if (!socket.Connect(token, out error))
                {
                    error ??= socket.LastError;
                    return false;
                }
            }
            catch (Exception ex)
            {
                error = ex.GetBaseException().Message;
                return false;
            }
            return socket.Authorize(credentials.PublicJWT, token, out error);
        }

        internal virtual void Disconnect()
        {
            socket?.Disconnect();
            channelMarkets.Clear();
        }

        internal void AddHandler(QuavaBexTradeHandler handler) => tradeHandlers += handler;
        internal void AddHandler(QuavaBexQuoteHandler handler) => quoteHandlers += handler;
        internal void AddHandler(QuavaBexOrderBookHandler handler) => orderBookHandlers += handler;
        internal void AddHandler(QuavaBexMarketInfoHandler handler) => marketInfoHandlers += handler;
        internal void AddHandler(QuavaBexMessageHandler handler) => messageHandlers += handler;
        internal void AddLevel2Handler(QuavaBexOrderBookHandler handler) => level2Handlers += handler;
        internal void RemoveHandler(QuavaBexTradeHandler handler) => tradeHandlers -= handler;
        internal void RemoveHandler(QuavaBexQuoteHandler handler) => quoteHandlers -= handler;
        internal void RemoveHandler(QuavaBexOrderBookHandler handler) => orderBookHandlers -= handler;
        internal void RemoveHandler(QuavaBexMarketInfoHandler handler) => marketInfoHandlers -= handler;
        internal void RemoveHandler(QuavaBexMessageHandler handler) => messageHandlers -= handler;
        internal void RemoveLevel2Handler(QuavaBexOrderBookHandler handler) => level2Handlers -= handler;

        internal void SubscribeQuotes(QuavaBexMarket market, CancellationToken token) => Subscribe(QuotesChannel, market, token, true);
        internal void SubscribeTrades(QuavaBexMarket market, CancellationToken token) => Subscribe(TradesChannel, market, token, true);
        internal void SubscribeOrderBook(QuavaBexMarket market, CancellationToken token) => Subscribe(OrderBookChannel, market, token, true);
        internal void UnsubscribeQuotes(QuavaBexMarket market, CancellationToken token) => Subscribe(QuotesChannel, market, token, false);
        internal void UnsubscribeTrades(QuavaBexMarket market, CancellationToken token) => Subscribe(TradesChannel, market, token, false);
        internal void UnsubscribeOrderBook(QuavaBexMarket market, CancellationToken token) => Subscribe(OrderBookChannel, market, token, false);

        private void Subscribe(string type, QuavaBexMarket market, CancellationToken token, bool subscribe)
        {
            var channel = type + ":" + market.Id;
            var payload = new ChannelPayload { Channel = channel };
            if (subscribe)
            {
                channelMarkets[channel] = market;
                socket.Subscribe(new SubscriptionRequest { Subscribe = payload }, type, token);
            }
            else if (channelMarkets.TryRemove(channel, out _))
                socket.Subscribe(new SubscriptionRequest { Unsubscribe = payload }, type, token);
        }

        private void OnData(ref JsonElement data, string channel, string type, bool isSnapshot)
        {
            // A subscription's acknowledgement without data carries nothing to pass on.
            if (!channelMarkets.TryGetValue(channel, out var market) || data.ValueKind != JsonValueKind.Object && data.ValueKind != JsonValueKind.Array
                || data.ValueKind == JsonValueKind.Object && !data.EnumerateObject().Any())
                return;
            switch (type)
            {
                case TradesChannel:
                    foreach (var trade in data.ValueKind == JsonValueKind.Array ? data.Deserialize<QuavaBexTrade[]>(options) : new[] { data.Deserialize<QuavaBexTrade>(options) })
                        tradeHandlers?.Invoke(market, trade);
                    break;
                case QuotesChannel:
                    // The part's BestQuote carries no JSON names: its fields are read from the message's (time in microseconds).
                    quoteHandlers?.Invoke(market, new QuavaBexQuote
                    {
                        BidPrice = data.GetProperty("bid").Deserialize<double>(options),
                        BidSize = data.GetProperty("bid_size").Deserialize<double>(options),
                        AskPrice = data.GetProperty("ask").Deserialize<double>(options),
                        AskSize = data.GetProperty("ask_size").Deserialize<double>(options),
                        Time = DateTimeOffset.FromUnixTimeMilliseconds(data.GetProperty("timestamp").GetInt64() / 1000).UtcDateTime,
                    });
                    break;
                case OrderBookChannel:
                    var book = data.Deserialize<QuavaBexOrderBook>(options);
                    orderBookHandlers?.Invoke(market, book);
                    level2Handlers?.Invoke(market, book);
                    break;
            }
        }
    }
}
