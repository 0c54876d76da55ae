namespace GateIOVendor
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Globalization;
    using System.Linq;
    using System.Threading;
    using global::GateIOVendor.API.REST.Models;
    using global::GateIOVendor.API.Websocket;
    using global::GateIOVendor.API.Websocket.Models;
    using Newtonsoft.Json.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using static GateIO_Public_API_Client;

    /// <summary>
    /// The vendor the wrapper creates for the Autodetect connection (and the base of the keyed ones): the markets the
    /// product switches choose (spot currency pairs, USDT- and BTC-settled futures contracts), their book ticker
    /// (Quote), trades (Last) and order book (DOMQuote) streams, candles and trades for history. A spot pair and a
    /// perpetual contract share their exchange name (BTC_USDT), so a contract's symbol id is "name.settle".
    /// </summary>
    internal class GateIO_Public_API_Vendor : Vendor
    {
        internal const string ExchangeId = "Gate.io";
        protected readonly GateIO_Public_API_Client Client;
        protected readonly ConcurrentDictionary<string, GateIOSpotSymbol> SpotPairs = new();
        protected readonly ConcurrentDictionary<string, (string Settle, GateIOFuturesContract Contract)> Contracts = new();
        protected readonly ConcurrentDictionary<string, GateIOStream> streams = new();
        private readonly ConcurrentDictionary<string, int> subscriptions = new();

        public GateIO_Public_API_Vendor(GateIO_Public_API_Client client) => this.Client = client;

        protected APISettings Settings => this.Client.Settings;

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var token = connectRequestParameters.CancellationToken;
            var products = this.Settings.Products;
            if (products.UseSpot)
            {
                var pairs = this.Client.Get("/spot/currency_pairs", null, token, out var error);
                if (error != null)
                    return ConnectionResult.CreateFail(error);
                foreach (var p in pairs.ToObject<GateIOSpotSymbol[]>().Where(p => p.TradeStatus != GateIOTradeStatus.untradable))
                    this.SpotPairs[p.Name] = p;
                if (!this.OpenStream("spot", this.Settings.SpotWebsocketEndpoint, token, out error))
                    return ConnectionResult.CreateFail(error);
            }

            foreach (var (settle, use, url) in new[] { ("usdt", products.UseUSDTFutures, this.Settings.FuturesUsdtWebsocketEndpoint), ("btc", products.UseBTCFutures, this.Settings.FuturesBtcWebsocketEndpoint) })
            {
                if (!use)
                    continue;
                var contracts = this.Client.Get($"/futures/{settle}/contracts", null, token, out var error);
                if (error != null)
                    return ConnectionResult.CreateFail(error);
                foreach (var c in contracts.ToObject<GateIOFuturesContract[]>().Where(c => !c.InDelisting))
                    this.Contracts[ContractId(c.Name, settle)] = (settle, c);
                if (!this.OpenStream(settle, url, token, out error))
                    return ConnectionResult.CreateFail(error);
            }

            return token.IsCancellationRequested ? ConnectionResult.CreateCancelled() : ConnectionResult.CreateSuccess();
        }

        private bool OpenStream(string key, string url, CancellationToken token, out string error)
        {
            error = null;
            try
            {
                var stream = new GateIOStream(m => this.OnStreamMessage(key, m));
                stream.Connect(url, token);
                this.streams[key] = stream;
                return true;
            }
            catch (Exception ex)
            {
                error = ex.Message;
                return false;
            }
        }

        public override void Disconnect()
        {
            foreach (var s in this.streams.Values)
                s.Dispose();
            this.streams.Clear();
            this.subscriptions.Clear();
        }

        public override PingResult Ping()
        {
            var watch = Stopwatch.StartNew();
            this.Client.Get("/spot/time", null, CancellationToken.None, out var error);
            if (error != null || this.streams.Values.Any(s => !s.IsOpen))
                return new PingResult { State = PingEnum.Disconnected };
            return new PingResult { State = PingEnum.Connected, PingTime = watch.Elapsed };
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
            => new() { SymbolTypes = this.Contracts.IsEmpty ? new List<SymbolType> { SymbolType.Crypto } : new List<SymbolType> { SymbolType.Crypto, SymbolType.Swap } };

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
            => new List<MessageExchange> { new() { Id = ExchangeId, ExchangeName = ExchangeId } };

        public override IList<MessageAsset> GetAssets(CancellationToken token)
            => this.SpotPairs.Values.SelectMany(p => new[] { p.Base, p.Quote })
                .Concat(this.Contracts.Values.SelectMany(c => new[] { c.Contract.BaseCurrencyAssetID, c.Contract.QuotingCurrencyAssetID }))
                .Distinct().Select(a => new MessageAsset { Id = a, Name = a, MinimumChange = 1e-8 }).ToList<MessageAsset>();

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
            => this.SpotPairs.Values.Select(this.CreateSpotSymbol).Concat(this.Contracts.Select(c => this.CreateContractSymbol(c.Key, c.Value.Contract))).ToList();

        /// <summary>A currency pair, the part's GateIOSpotSymbol.</summary>
        private MessageSymbol CreateSpotSymbol(GateIOSpotSymbol p)
        {
            // precision and amount_precision are decimal places of price and amount.
            double tick = Math.Pow(10, -p.Precision);
            double step = Math.Pow(10, -p.AmountPrecision);
            return new MessageSymbol(p.Name)
            {
                Name = p.Name,
                Description = p.Base + "/" + p.Quote,
                SymbolType = SymbolType.Crypto,
                ExchangeId = ExchangeId,
                HistoryType = HistoryType.Last,
                ProductAssetId = p.Base,
                QuotingCurrencyAssetID = p.Quote,
                MinLot = p.MinBaseAmount > 0 ? p.MinBaseAmount : step,
                MaxLot = double.MaxValue,
                LotStep = step,
                TickSize = tick,
                VariableTickList = new List<VariableTick> { new(tick) }
            };
        }

        internal static string ContractId(string name, string settle) => name + "." + settle;

        /// <summary>A perpetual contract, the part's GateIOFuturesContract.</summary>
        private MessageSymbol CreateContractSymbol(string id, GateIOFuturesContract c)
        {
            string name = c.Name;
            double tick = c.OrderPriceRound;
            return new MessageSymbol(id)
            {
                Name = name,
                Description = name.Replace('_', '/') + " perpetual",
                SymbolType = SymbolType.Swap,
                ExchangeId = ExchangeId,
                HistoryType = HistoryType.Last,
                ProductAssetId = c.BaseCurrencyAssetID,
                QuotingCurrencyAssetID = c.QuotingCurrencyAssetID,
                // Futures amounts are whole contracts of quanto_multiplier base units each.
                LotSize = c.QuantoMultiplier > 0 ? c.QuantoMultiplier : 1,
                MinLot = c.OrderSizeMin > 0 ? c.OrderSizeMin : 1,
                MaxLot = c.OrderSizeMax > 0 ? c.OrderSizeMax : double.MaxValue,
                LotStep = 1,
                TickSize = tick,
                VariableTickList = new List<VariableTick> { new(tick) }
            };
        }

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            foreach (var (stream, channel, payload) in this.Channels(parameters))
            {
                if (stream != null && this.subscriptions.AddOrUpdate(channel + payload[0], 1, (_, n) => n + 1) == 1)
                    stream.Subscribe(channel, payload);
            }
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            foreach (var (stream, channel, payload) in this.Channels(parameters))
            {
                string key = channel + payload?[0];
                if (stream == null || !this.subscriptions.TryGetValue(key, out var n))
                    continue;
                if (n <= 1)
                {
                    this.subscriptions.TryRemove(key, out _);
                    stream.Unsubscribe(channel, payload);
                }
                else
                {
                    this.subscriptions[key] = n - 1;
                }
            }
        }

        /// <summary>A subscription's channels: quotes also take the tickers channel (the day bar), as the part's market
        /// client subscribes a symbol's ticker with its quotes.</summary>
        private IEnumerable<(GateIOStream Stream, string Channel, string[] Payload)> Channels(SubscribeQuotesParameters p)
        {
            var c = this.Channel(p);
            yield return c;
            if (p.SubscribeType == SubscribeQuoteType.Level1 && c.Stream != null)
                yield return (c.Stream, c.Channel == GateIOWebsocketChannels.SpotBookTicker ? GateIOWebsocketChannels.SpotTickers : GateIOWebsocketChannels.FuturesTickers, new[] { c.Payload[0] });
        }

        private (GateIOStream Stream, string Channel, string[] Payload) Channel(SubscribeQuotesParameters p)
        {
            string id = p.SymbolId;
            if (this.Contracts.TryGetValue(id, out var c))
            {
                this.streams.TryGetValue(c.Settle, out var fs);
                id = c.Contract.Name;
                return p.SubscribeType switch
                {
                    SubscribeQuoteType.Level1 => (fs, GateIOWebsocketChannels.FuturesBookTicker, new[] { id }),
                    SubscribeQuoteType.Last => (fs, GateIOWebsocketChannels.FuturesTrades, new[] { id }),
                    SubscribeQuoteType.Level2 => (fs, GateIOWebsocketChannels.FuturesOrderBook, new[] { id, "20", "0" }),
                    _ => default
                };
            }

            if (!this.SpotPairs.ContainsKey(id) || !this.streams.TryGetValue("spot", out var s))
                return default;
            return p.SubscribeType switch
            {
                SubscribeQuoteType.Level1 => (s, GateIOWebsocketChannels.SpotBookTicker, new[] { id }),
                SubscribeQuoteType.Last => (s, GateIOWebsocketChannels.SpotTrades, new[] { id }),
                SubscribeQuoteType.Level2 => (s, GateIOWebsocketChannels.SpotOrderBook, new[] { id, "20", "100ms" }),
                _ => default
            };
        }

        private static DateTime FromMs(long ms) => DateTimeOffset.FromUnixTimeMilliseconds(ms).UtcDateTime;

        /// <summary>A message of the spot stream (market "spot") or of a futures settle's stream (its settle).</summary>
        protected virtual void OnStreamMessage(string market, JObject message)
        {
            var result = message["result"];
            string Id(string name) => market == "spot" ? name : ContractId(name, market);
            switch ((string)message["channel"])
            {
                case GateIOWebsocketChannels.SpotBookTicker:
                case GateIOWebsocketChannels.FuturesBookTicker:
                    var ticker = result.ToObject<GateIOBookTicker>();
                    this.PushMessage(new Quote(Id(ticker.InstrumentId), ticker.Bid, ticker.BidAmount, ticker.Ask, ticker.AskAmount, ticker.Time));
                    break;
                case GateIOWebsocketChannels.SpotTickers:
                case GateIOWebsocketChannels.FuturesTickers:
                    // The day bar, as the part's market vendor makes it: bid and ask only from a spot ticker, a contract's
                    // funding rate where it has one. Spot sends one ticker, futures a list (the part's GateIOTicker).
                    foreach (var t in (result is JArray list ? list.OfType<JObject>() : new[] { (JObject)result }).Select(t => t.ToObject<GateIOTicker>()))
                    {
                        var bar = new DayBar(Id(t.InstrumentId), DateTimeOffset.FromUnixTimeSeconds((long)message["time"]).UtcDateTime)
                        {
                            Last = t.Last, High = t.High24h, Low = t.Low_24h, ChangePercentage = t.ChangePercentage, Volume = t.BaseVolume, QuoteAssetVolume = t.QuoteVolume
                        };
                        if (market == "spot")
                            (bar.Ask, bar.Bid) = (t.LowestAsk, t.HighestBid);
                        else if (t.FundingRate != null)
                            bar.FundingRate = t.FundingRate.Value;
                        this.PushMessage(bar);
                    }

                    break;
                case GateIOWebsocketChannels.SpotTrades:
                    this.PushMessage(new Last(Id((string)result["currency_pair"]), D(result["price"]), D(result["amount"]), FromMs((long)D(result["create_time_ms"])))
                    {
                        TradeId = (string)result["id"],
                        AggressorFlag = (string)result["side"] == "buy" ? AggressorFlag.Buy : AggressorFlag.Sell
                    });
                    break;
                case GateIOWebsocketChannels.FuturesTrades:
                    // A futures trade's size is signed: negative is a sell.
                    foreach (var t in result.OfType<JObject>())
                    {
                        double size = D(t["size"]);
                        this.PushMessage(new Last(Id((string)t["contract"]), D(t["price"]), Math.Abs(size), FromMs((long)D(t["create_time_ms"])))
                        {
                            TradeId = (string)t["id"],
                            AggressorFlag = size < 0 ? AggressorFlag.Sell : AggressorFlag.Buy
                        });
                    }

                    break;
                case GateIOWebsocketChannels.SpotOrderBook:
                case GateIOWebsocketChannels.FuturesOrderBook:
                {
                    // The part's GateIOOrderBookUpdateResponse: spot levels are [price, amount], futures levels {p, s}.
                    var book = result.ToObject<GateIOOrderBookUpdateResponse>();
                    string symbol = Id((string)(result["s"] ?? result["contract"]));
                    var dom = new DOMQuote(symbol, book.Time);
                    foreach (var (side, list, levels) in new[] { (QuotePriceType.Bid, dom.Bids, book.Bids), (QuotePriceType.Ask, dom.Asks, book.Asks) })
                    {
                        foreach (var level in levels ?? new GateIOOrderBookLevelItem[0])
                            list.Add(new Level2Quote(side, symbol, level.Price.ToString(CultureInfo.InvariantCulture), level.Price, level.Size, book.Time));
                    }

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

        private static string Interval(Period period) => period.BasePeriod switch
        {
            BasePeriod.Minute => period.PeriodMultiplier + "m",
            BasePeriod.Hour => period.PeriodMultiplier + "h",
            BasePeriod.Day => period.PeriodMultiplier + "d",
            BasePeriod.Week => period.PeriodMultiplier + "w",
            _ => null
        };

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var items = new List<IHistoryItem>();
            var token = requestParameters.CancellationToken;
            string id = requestParameters.SymbolId;
            var fromTime = requestParameters.FromTime.ToUniversalTime();
            var toTime = requestParameters.ToTime == default ? DateTime.UtcNow : requestParameters.ToTime.ToUniversalTime();
            long from = new DateTimeOffset(fromTime).ToUnixTimeSeconds(), to = new DateTimeOffset(toTime).ToUnixTimeSeconds();
            bool futures = this.Contracts.TryGetValue(id, out var contract);
            if (futures)
                id = contract.Contract.Name;

            if (requestParameters.Aggregation is HistoryAggregationTime time)
            {
                string interval = Interval(time.Period);
                if (interval == null)
                    return items;
                var rows = futures
                    ? this.Client.Get($"/futures/{contract.Settle}/candlesticks", $"contract={id}&interval={interval}&from={from}&to={to}", token, out _)
                    : this.Client.Get("/spot/candlesticks", $"currency_pair={id}&interval={interval}&from={from}&to={to}", token, out _);
                // The part's GateIOCandleItem: spot rows [time, quote volume, close, high, low, open, base volume, finished];
                // futures {t, v, c, h, l, o, sum}.
                foreach (var c in (rows ?? new JArray()).ToObject<GateIOCandleItem[]>())
                    items.Add(new HistoryItemBar { TicksLeft = c.Time.Ticks, Open = c.Open, High = c.High, Low = c.Low, Close = c.Close, Volume = c.Volume ?? 0, QuoteAssetVolume = c.QuoteCurrencyVolume ?? 0 });
            }
            else if (requestParameters.Aggregation is HistoryAggregationTick)
            {
                var trades = futures
                    ? this.Client.Get($"/futures/{contract.Settle}/trades", $"contract={id}&from={from}&to={to}", token, out _)
                    : this.Client.Get("/spot/trades", $"currency_pair={id}&from={from}&to={to}", token, out _);
                foreach (var t in trades ?? new JArray())
                {
                    double size = D(t[futures ? "size" : "amount"]);
                    bool sell = futures ? size < 0 : (string)t["side"] == "sell";
                    items.Add(new HistoryItemLast { TicksLeft = FromMs((long)D(t["create_time_ms"])).Ticks, Price = D(t["price"]), Volume = Math.Abs(size), AggressorFlag = sell ? AggressorFlag.Sell : AggressorFlag.Buy });
                }
            }

            return items.OrderBy(i => i.TicksLeft).ToList();
        }
    }
}
