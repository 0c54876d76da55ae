namespace KuCoinVendor.Hub
{
    using System;
    using MarketKind = global::KuCoinVendor.Internal.MarketKind;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using System.Threading;
    using ConnectionInfo = global::KuCoinVendor.Api.Models.ConnectionInfo;
    using global::KuCoinVendor.API.SpotExchange.Models;
    using global::KuCoinVendor.Api;
    using global::KuCoinVendor.Api.Common;
    using global::KuCoinVendor.Api.Models;
    using global::KuCoinVendor.Futures;
    using SideCode = global::KuCoinVendor.Internal.SideCode;
    using global::KuCoinVendor.Spot;
    using Newtonsoft.Json.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    /// <summary>
    /// The vendor the wrapper creates for a public (Spot) connection: spot symbols from /api/v1/symbols, the public
    /// feed through the bullet-public token (ticker → Quote, match → Last, level2Depth5 → DOMQuote), klines and
    /// recent trades for history, /api/v1/timestamp for ping. With the derivatives market's settings it also runs
    /// the futures market: contracts from /api/v1/contracts/active (FuturesContract), their own bullet-public feed
    /// (tickerV2 → Quote, execution → Last, level2Depth5 → DOMQuote) and klines from /api/v1/kline/query; the funding
    /// of a perpetual contract with a quote subscription comes as day bars (PublicApiClientAdapter.Funding.cs).
    /// </summary>
    internal partial class PublicApiClientAdapter : Vendor
    {
        protected readonly IClientSettings[] Settings;
        protected readonly KuCoinRestClient PublicRest;
        protected readonly ConcurrentDictionary<string, SpotSymbol> SpotSymbols = new();
        private readonly ConcurrentDictionary<string, int> topics = new();
        protected KuCoinStream Stream;
        protected readonly KuCoinRestClient DerivativeRest;
        protected readonly ConcurrentDictionary<string, FuturesContract> Contracts = new();
        protected KuCoinStream DerivativeStream;

        public PublicApiClientAdapter(params IClientSettings[] settings)
        {
            this.Settings = settings;
            var spot = settings.FirstOrDefault(s => s.Market == MarketKind.Spot);
            if (spot != null)
                this.PublicRest = new KuCoinRestClient(spot.Environment);
            var derivative = settings.FirstOrDefault(s => s.Market == MarketKind.Futures);
            if (derivative != null)
                this.DerivativeRest = new KuCoinRestClient(derivative.Environment);
        }

        protected string ExchangeId => Strings.KuCoinTitle;

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var token = connectRequestParameters.CancellationToken;
            if (this.PublicRest == null && this.DerivativeRest == null)
                return ConnectionResult.CreateFail(Strings.WrongTradingDataTypeCombination);

            if (this.DerivativeRest != null)
            {
                var contracts = this.DerivativeRest.Get<납.FundingContract[]>("/api/v1/contracts/active", token, out var contractsError);
                if (!string.IsNullOrEmpty(contractsError))
                    return ConnectionResult.CreateFail(contractsError);
                foreach (var c in contracts ?? [])
                    this.Contracts[c.SymbolId] = c;

                var derivativeInfo = this.DerivativeRest.Post<ConnectionInfo>("/api/v1/bullet-public", null, token, out contractsError);
                if (!string.IsNullOrEmpty(contractsError))
                    return ConnectionResult.CreateFail(contractsError);
                try
                {
                    this.DerivativeStream = new KuCoinStream(this.OnStreamMessage);
                    this.DerivativeStream.Connect(derivativeInfo, token);
                }
                catch (Exception ex)
                {
                    return ConnectionResult.CreateFail(ex.Message);
                }
            }

            if (this.PublicRest == null)
                return ConnectionResult.CreateSuccess();

            var symbols = this.PublicRest.Get<SpotSymbol[]>("/api/v1/symbols", token, out var error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            foreach (var s in symbols ?? [])
                this.SpotSymbols[s.Symbol] = s;

            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled();

            var info = this.PublicRest.Post<ConnectionInfo>("/api/v1/bullet-public", null, token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);

            try
            {
                this.Stream = new KuCoinStream(this.OnStreamMessage);
                this.Stream.Connect(info, token);
            }
            catch (Exception ex)
            {
                return ConnectionResult.CreateFail(ex.Message);
            }

            return ConnectionResult.CreateSuccess();
        }

        public override void Disconnect()
        {
            this.Stream?.Dispose();
            this.Stream = null;
            this.DerivativeStream?.Dispose();
            this.DerivativeStream = null;
            this.StopFunding();
            this.topics.Clear();
        }

        public override PingResult Ping()
        {
            var rest = this.PublicRest ?? this.DerivativeRest;
            if (rest == null)
                return PingResult.Disconnected();
            var watch = Stopwatch.StartNew();
            rest.Get<long>("/api/v1/timestamp", CancellationToken.None, out var error);
            if (!string.IsNullOrEmpty(error) || (this.Stream ?? this.DerivativeStream) is not { IsOpen: true })
                return new PingResult { State = PingEnum.Disconnected };
            return new PingResult { State = PingEnum.Connected, PingTime = watch.Elapsed };
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
            => new() { SymbolTypes = this.DerivativeRest == null ? new List<SymbolType> { SymbolType.Crypto } : new List<SymbolType> { SymbolType.Crypto, SymbolType.Futures } };

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
            => new List<MessageExchange> { new() { Id = this.ExchangeId, ExchangeName = this.ExchangeId } };

        public override IList<MessageAsset> GetAssets(CancellationToken token)
            => this.SpotSymbols.Values.SelectMany(s => new[] { s.BaseCurrency, s.QuoteCurrency })
                .Concat(this.Contracts.Values.SelectMany(c => new[] { c.BaseCurrency, c.QuoteCurrency })).Distinct()
                .Select(a => new MessageAsset { Id = a, Name = a, MinimumChange = 1e-8 }).ToList<MessageAsset>();

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
            => this.SpotSymbols.Values.Select(this.CreateSymbol).Concat(this.Contracts.Values.Select(this.CreateSymbol)).ToList();

        /// <summary>
        /// A contract's lot is its multiplier (absolute value); dated contracts are futures with expiry and root,
        /// perpetual ones crypto, as the part's futures market-data vendor shows them.
        /// </summary>
        protected MessageSymbol CreateSymbol(FuturesContract c)
        {
            double lot = Math.Abs(c.Multiplier ?? 1);
            var info = new MessageSymbol(c.SymbolId)
            {
                Name = c.Name,
                Description = c.BaseCurrency + "/" + c.QuoteCurrency,
                ExchangeId = this.ExchangeId,
                HistoryType = HistoryType.Last,
                ProductAssetId = c.BaseCurrency,
                QuotingCurrencyAssetID = c.QuoteCurrency,
                LotSize = lot,
                MinLot = c.LotSize ?? 1,
                LotStep = c.LotSize ?? 1,
                MaxLot = c.MaxOrderQty ?? double.MaxValue,
                TickSize = c.TickSize ?? 0.01,
                VariableTickList = new List<VariableTick> { new(c.TickSize ?? 0.01) }
            };
            if (c.SymbolType == KuCoinSymbolType.Futures)
            {
                info.SymbolType = SymbolType.Futures;
                info.ExpirationDate = c.ExpireDate;
                info.Root = c.RootSymbol;
            }
            else
            {
                info.SymbolType = SymbolType.Crypto;
            }

            return info;
        }

        protected MessageSymbol CreateSymbol(SpotSymbol s) => new(s.Symbol)
        {
            Name = s.Symbol,
            Description = s.BaseCurrency + "/" + s.QuoteCurrency,
            SymbolType = SymbolType.Crypto,
            ExchangeId = this.ExchangeId,
            HistoryType = HistoryType.Last,
            ProductAssetId = s.BaseCurrency,
            QuotingCurrencyAssetID = s.QuoteCurrency,
            MinLot = s.BaseMinSize ?? 0,
            MaxLot = s.BaseMaxSize > 0 ? s.BaseMaxSize.Value : double.MaxValue,
            LotStep = s.BaseIncrement ?? 0,
            TickSize = s.PriceIncrement ?? 0,
            VariableTickList = new List<VariableTick> { new(s.PriceIncrement ?? 0) }
        };

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            var topic = this.Topic(parameters);
            if (topic != null && this.topics.AddOrUpdate(topic, 1, (_, n) => n + 1) == 1)
            {
                this.StreamOf(parameters.SymbolId)?.Subscribe(topic);
                this.WatchFunding(parameters);
            }
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            var topic = this.Topic(parameters);
            if (topic == null || !this.topics.TryGetValue(topic, out var n))
                return;
            if (n <= 1)
            {
                this.topics.TryRemove(topic, out _);
                this.StreamOf(parameters.SymbolId)?.Unsubscribe(topic);
                this.UnwatchFunding(parameters);
            }
            else
            {
                this.topics[topic] = n - 1;
            }
        }

        private KuCoinStream StreamOf(string symbolId) => this.Contracts.ContainsKey(symbolId) ? this.DerivativeStream : this.Stream;

        private string Topic(SubscribeQuotesParameters p)
        {
            if (this.Contracts.ContainsKey(p.SymbolId))
                return p.SubscribeType switch
                {
                    SubscribeQuoteType.Level1 => "/contractMarket/tickerV2:" + p.SymbolId,
                    SubscribeQuoteType.Last => "/contractMarket/execution:" + p.SymbolId,
                    SubscribeQuoteType.Level2 => "/contractMarket/level2Depth5:" + p.SymbolId,
                    _ => null
                };
            return this.SpotSymbols.ContainsKey(p.SymbolId) ? SpotTopic(p) : null;
        }

        private static string SpotTopic(SubscribeQuotesParameters p) => p.SubscribeType switch
        {
            SubscribeQuoteType.Level1 => "/market/ticker:" + p.SymbolId,
            SubscribeQuoteType.Last => "/market/match:" + p.SymbolId,
            SubscribeQuoteType.Level2 => "/spotMarket/level2Depth5:" + p.SymbolId,
            _ => null
        };

        private static DateTime FromMs(long ms) => DateTimeOffset.FromUnixTimeMilliseconds(ms).UtcDateTime;

        protected virtual void OnStreamMessage(JObject message)
        {
            var topic = (string)message["topic"] ?? string.Empty;
            var data = message["data"] as JObject;
            int colon = topic.IndexOf(':');
            if (data == null || colon < 0)
                return;
            string symbol = topic[(colon + 1)..];
            switch (topic[..colon])
            {
                case "/market/ticker":
                    this.PushMessage(new Quote(symbol, (double)data["bestBid"], (double)data["bestBidSize"], (double)data["bestAsk"], (double)data["bestAskSize"], FromMs((long)data["time"])));
                    break;
                case "/market/match":
                case "/contractMarket/execution":
                {
                    // The part's fill model (spot time, futures ts, both in nanoseconds).
                    var fill = data.ToObject<OrderFill>();
                    var last = new Last(symbol, fill.Price.GetValueOrDefault(), fill.Size.GetValueOrDefault(), fill.Time)
                    {
                        AggressorFlag = fill.Side == SideCode.Buy ? AggressorFlag.Buy : AggressorFlag.Sell
                    };
                    this.PushMessage(last);
                    break;
                }
                case "/contractMarket/tickerV2":
                    // Futures feed times are in nanoseconds.
                    this.PushMessage(new Quote(symbol, (double)data["bestBidPrice"], (double)data["bestBidSize"], (double)data["bestAskPrice"], (double)data["bestAskSize"], FromMs((long)data["ts"] / 1_000_000)));
                    break;
                case "/spotMarket/level2Depth5":
                case "/contractMarket/level2Depth5":
                {
                    var time = FromMs((long)data["timestamp"]);
                    var dom = new DOMQuote(symbol, time);
                    foreach (var row in (JArray)data["bids"])
                        dom.Bids.Add(new Level2Quote(QuotePriceType.Bid, symbol, (string)row[0], (double)row[0], (double)row[1], time));
                    foreach (var row in (JArray)data["asks"])
                        dom.Asks.Add(new Level2Quote(QuotePriceType.Ask, symbol, (string)row[0], (double)row[0], (double)row[1], time));
                    this.PushMessage(dom);
                    break;
                }
            }
        }

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) => new()
        {
            AllowedAggregations = new[] { HistoryAggregationIds.Time, HistoryAggregationIds.Tick },
            AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR4, Period.DAY1, Period.WEEK1 },
            AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
            AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last }
        };

        private static string KlineType(Period period) => period.BasePeriod switch
        {
            BasePeriod.Minute => period.PeriodMultiplier + "min",
            BasePeriod.Hour => period.PeriodMultiplier + "hour",
            BasePeriod.Day => period.PeriodMultiplier + "day",
            BasePeriod.Week => period.PeriodMultiplier + "week",
            _ => null
        };

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var items = new List<IHistoryItem>();
            var token = requestParameters.CancellationToken;
            var from = new DateTimeOffset(requestParameters.FromTime.ToUniversalTime());
            // No end time means up to now.
            var toTime = requestParameters.ToTime == default ? DateTime.UtcNow : requestParameters.ToTime.ToUniversalTime();
            var to = new DateTimeOffset(toTime);

            if (this.Contracts.ContainsKey(requestParameters.SymbolId))
            {
                // Futures klines: granularity in minutes, times in milliseconds, rows [time, open, high, low, close, volume].
                if (requestParameters.Aggregation is not HistoryAggregationTime futuresTime || futuresTime.Period.Duration < TimeSpan.FromMinutes(1))
                    return items;
                var rows = this.DerivativeRest.Get<global::KuCoinVendor.API.DerivativeExchange.DerivativeCandlesResult>($"/api/v1/kline/query?symbol={requestParameters.SymbolId}&granularity={(int)futuresTime.Period.Duration.TotalMinutes}&from={from.ToUnixTimeMilliseconds()}&to={to.ToUnixTimeMilliseconds()}", token, out _);
                foreach (var c in (rows?.Candles ?? []).OrderBy(c => c.Time))
                    items.Add(new HistoryItemBar { TicksLeft = c.Time.Ticks, Open = c.Open, High = c.High, Low = c.Low, Close = c.Close, Volume = c.Volume });
                return items;
            }

            if (this.PublicRest == null)
                return items;

            if (requestParameters.Aggregation is HistoryAggregationTime time)
            {
                var type = KlineType(time.Period);
                if (type == null)
                    return items;
                var result = this.PublicRest.Get<JsonSpotCandleItem>($"/api/v1/market/candles?type={type}&symbol={requestParameters.SymbolId}&startAt={from.ToUnixTimeSeconds()}&endAt={to.ToUnixTimeSeconds()}", token, out _);
                // The exchange sends the newest kline first.
                foreach (var c in (result?.Candles ?? []).OrderBy(c => c.Time))
                    items.Add(new HistoryItemBar { TicksLeft = c.Time.Ticks, Open = c.Open, High = c.High, Low = c.Low, Close = c.Close, Volume = c.Volume, QuoteAssetVolume = c.Amount });
            }
            else if (requestParameters.Aggregation is HistoryAggregationTick)
            {
                // The part's fill model, as the /market/match feed (time in nanoseconds).
                var trades = this.PublicRest.Get<OrderFill[]>($"/api/v1/market/histories?symbol={requestParameters.SymbolId}", token, out _);
                foreach (var t in (trades ?? []).OrderBy(t => t.Time))
                {
                    var at = t.Time;
                    if (at < requestParameters.FromTime.ToUniversalTime() || at > toTime)
                        continue;
                    items.Add(new HistoryItemLast { TicksLeft = at.Ticks, Price = t.Price.GetValueOrDefault(), Volume = t.Size.GetValueOrDefault(), AggressorFlag = t.Side == SideCode.Buy ? AggressorFlag.Buy : AggressorFlag.Sell });
                }
            }

            return items;
        }
    }
}
