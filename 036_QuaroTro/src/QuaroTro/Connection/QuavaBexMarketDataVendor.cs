/*
 * Feeds the trading platform with market data taken from a QuavaBexClient. Connect loads the
 * market list into a dictionary keyed by market id and then opens the client connection.
 * OnConnected attaches handlers to the client's stream events, and these turn trades, quotes,
 * order book updates and market statistics into platform messages sent through PushMessage.
 * Disconnect detaches the handlers and clears the markets. Symbols, assets, history and
 * subscriptions are all served from that dictionary, so ids that Connect did not load give empty
 * results or are skipped.
 */
namespace QuaroTro.Connection { using System.Collections.Generic; using TradingPlatform.BusinessLayer; using TradingPlatform.BusinessLayer.Integration; using global::QuaroTro.API; using global::QuaroTro.API.Models; using System; using System.Threading; using System.Linq; using System.Collections.Concurrent; using Strings = a.n;
    internal class QuavaBexMarketDataVendor : Vendor {
        private readonly QuavaBexClient client;
        /// <summary>
        /// Keyed by market id. Connect fills it, Disconnect clears it, and every lookup below reads
        /// it. The constructor makes it a ConcurrentDictionary, so reads and writes from separate
        /// calls need no extra lock.
        /// </summary>
        protected readonly IDictionary<string, QuavaBexMarket> markets;
        public QuavaBexMarketDataVendor(QuavaBexClient apiClient) : base() { client = apiClient; markets = new ConcurrentDictionary<string, QuavaBexMarket>(); }
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters) {
            // The market list is fetched first. Cancellation is checked before the error, so a
            // cancelled request is reported as cancelled even if the fetch also failed.
            CancellationToken token = connectRequestParameters.CancellationToken; QuavaBexMarket[] loadedMarkets = client.GetMarkets(token, out string error);
            if (token.IsCancellationRequested) return ConnectionResult.CreateCancelled(Strings.냪());
            // Each market is stored under its Id, and a repeated Id keeps the later entry. Only
            // after this is the client's own connection opened, and its error, if any, becomes the
            // fail message.
            if (!string.IsNullOrEmpty(error)) return ConnectionResult.CreateFail(error, null); foreach (var market in loadedMarkets) markets[market.Id] = market;
            return client.Connect(token, out error) ? ConnectionResult.CreateSuccess(Strings.냪(), null) : ConnectionResult.CreateFail(error, null);
        }
        /// <summary>
        /// Each client event is bound to a handler. Quote goes to the trade overload that pushes
        /// Last ticks, and LastQuote goes to the quote overload. OpenInterest goes to OnLevel2Data,
        /// which pushes order book levels one by one. MarketInfo goes to the overload that pushes a
        /// whole DOMQuote, LastMarketInfo goes to the DayBar builder, and Error goes to the trading
        /// log. The base call runs after the handlers are attached.
        /// </summary>
        public override void OnConnected(CancellationToken token) { if (client != null) { client.Quote += new QuavaBexTradeHandler(OnStreamData); client.LastQuote += new QuavaBexQuoteHandler(OnStreamData); client.OpenInterest += new QuavaBexOrderBookHandler(OnLevel2Data); client.MarketInfo += new QuavaBexOrderBookHandler(OnStreamData); client.LastMarketInfo += new QuavaBexMarketInfoHandler(OnStreamData); client.Error += new QuavaBexMessageHandler(LogTrading); } base.OnConnected(token); }
        /// <summary>
        /// Removing a handler through a new delegate works because delegates compare equal when
        /// they wrap the same method on the same instance. Markets are cleared first, so lookups
        /// find nothing until the next Connect, and the handlers are detached before
        /// client.Disconnect.
        /// </summary>
        public override void Disconnect() { markets.Clear(); if (client != null) { client.Quote -= new QuavaBexTradeHandler(OnStreamData); client.LastQuote -= new QuavaBexQuoteHandler(OnStreamData); client.OpenInterest -= new QuavaBexOrderBookHandler(OnLevel2Data); client.MarketInfo -= new QuavaBexOrderBookHandler(OnStreamData); client.LastMarketInfo -= new QuavaBexMarketInfoHandler(OnStreamData); client.Error -= new QuavaBexMessageHandler(LogTrading); client.Disconnect(); } base.Disconnect(); }
        /// <summary>
        /// Both the state and the round-trip time are read from the client's properties.
        /// </summary>
        public override PingResult Ping() => new PingResult() { State = client.IsConnected ? PingEnum.Connected : PingEnum.Disconnected, RoundTripTime = client.RoundTripTime };
        /// <summary>
        /// Adds one extra rule, with Value false, to the base rule list.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token) { var rules = base.GetRules(token); rules.Add(new MessageRule() { Name = Strings.냟(), Value = false }); return rules; }
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => new MessageSymbolTypes() { SymbolTypes = new[] { SymbolType.Crypto } };
        public override IList<MessageSymbol> GetSymbols(CancellationToken token) {
            // Each loaded market yields one symbol. TryCreateSymbol reads the values of
            // ProductType, MinOrder and MinTick, so every market needs them set.
            var symbols = new List<MessageSymbol>(); foreach (var market in markets.Values) if (TryCreateSymbol(market, out MessageSymbol symbol)) symbols.Add(symbol);
            return symbols;
        }
        public override IList<MessageAsset> GetAssets(CancellationToken token) {
            // Base and quote currencies of all markets are merged, and the first asset made for an
            // id is kept. For markets BTC-USD and ETH-USD this gives three assets: BTC, USD and
            // ETH.
            var assetsById = new Dictionary<string, MessageAsset>();
            foreach (var market in markets.Values) {
                if (!assetsById.ContainsKey(market.BaseCurrency) && TryCreateAsset(market.BaseCurrency, out var baseAsset)) assetsById.Add(market.BaseCurrency, baseAsset);
                if (!assetsById.ContainsKey(market.QuoteCurrency) && TryCreateAsset(market.QuoteCurrency, out var quoteAsset)) assetsById.Add(market.QuoteCurrency, quoteAsset);
            }
            return assetsById.Values.ToList();
        }
        /// <summary>
        /// Exactly one exchange is reported. Its id is the same value TryCreateSymbol puts in
        /// ExchangeId, so every symbol points to it.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token) => new List<MessageExchange>() { new MessageExchange() { Id = Strings.넑(), ExchangeName = Strings.넑() } };
        /// <summary>
        /// Time bars are offered only for the seven listed periods, and both tick and time history
        /// use Last prices. Downloads run in one-day steps for minute data and in 365-day steps for
        /// daily data.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellationToken) => new HistoryMetadata() { AllowedAggregations = new[] { Strings.낵(), Strings.났() }, AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR4, Period.DAY1 }, AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last }, AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last }, DownloadingStep_Minute = TimeSpan.FromDays(1), DownloadingStep_Day = TimeSpan.FromDays(365) };
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) {
            // An id that Connect did not load gives an empty list instead of an error.
            if (!markets.TryGetValue(requestParameters.SymbolId, out var market)) return new List<IHistoryItem>();
            switch (requestParameters.Aggregation) {
                case HistoryAggregationTick _: {
                        QuavaBexTrade[] trades = client.GetTrades(market, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken, out var tradesError);
                        // A client error is pushed as a refused deal ticket, and the request then
                        // yields no items.
                        if (!string.IsNullOrEmpty(tradesError)) { this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(tradesError)); return new List<IHistoryItem>(); }
                        var tickItems = new List<IHistoryItem>(); long lastTicks = 0;
                        // Trades are walked from the last array element to the first, so the items
                        // come out in the reverse of the client's order. Only trades timed within
                        // From..To, with both ends included, are kept.
                        for (int i = trades.Length - 1; i >= 0; i--) {
                            var trade = trades[i]; var time = trade.Time;
                            if (requestParameters.FromTime.Ticks <= time.Ticks && requestParameters.ToTime.Ticks >= time.Ticks) {
                                // Timestamps are forced to rise strictly: a trade at or before the
                                // previous item's ticks gets the previous value plus one. For
                                // example, three trades all at tick 100 become 100, 101 and 102. A
                                // lastTicks of 0 means no item has been added yet.
                                if (lastTicks != 0 && time.Ticks <= lastTicks) lastTicks = lastTicks + 1; else lastTicks = time.Ticks;
                                // QuoteAssetVolume is price times size; for example, a price of
                                // 20000 and a size of 0.5 give 10000.
                                tickItems.Add(new HistoryItemLast() { Price = trade.Price, Volume = trade.Size, AggressorFlag = QuavaBexConverter.ToAggressorFlag(trade.Side), TicksLeft = lastTicks, QuoteAssetVolume = trade.Price * trade.Size });
                            }
                        }
                        return tickItems;
                    }
                case HistoryAggregationTime timeAggregation: {
                        // The platform period is converted to the exchange's period value before
                        // the request.
                        var period = QuavaBexConverter.ToVendorPeriod(timeAggregation.Period);
                        QuavaBexCandle[] candles = client.GetCandles(market, requestParameters.FromTime, requestParameters.ToTime, period, requestParameters.CancellationToken, out var candlesError);
                        if (!string.IsNullOrEmpty(candlesError)) { this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(candlesError)); return new List<IHistoryItem>(); }
                        var barItems = new List<IHistoryItem>();
                        // Candles are also read back to front. The loop stops at the first candle
                        // at or after ToTime, so it keeps From inclusive to To exclusive, and this
                        // relies on times rising in the order walked. For example, with hourly
                        // candles at 09:00, 10:00 and 11:00, a 10:00 to 11:00 request returns only
                        // the 10:00 bar.
                        for (int i = candles.Length - 1; i >= 0; i--) {
                            var candle = candles[i]; var candleTime = candle.Time;
                            if (requestParameters.FromTime <= candleTime) {
                                if (requestParameters.ToTime <= candleTime) break;
                                // TicksLeft carries the candle's own time in ticks.
                                barItems.Add(new HistoryItemBar() { Open = candle.Open, Close = candle.Close, High = candle.High, Low = candle.Low, TicksLeft = candle.Time.Ticks, Volume = candle.Volume });
                            }
                        }
                        return barItems;
                    }
                // Any other aggregation type yields no history.
                default: return new List<IHistoryItem>();
            }
        }
        /// <summary>
        /// Quote, Last and Level2 map to the client's quote, trade and order book subscriptions.
        /// Other subscribe types and unknown ids are ignored.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) {
            if (!markets.TryGetValue(parameters.SymbolId, out var market)) return;
            switch (parameters.SubscribeType) {
                case SubscribeQuoteType.Quote: client.SubscribeQuotes(market, parameters.CancellationToken); break;
                case SubscribeQuoteType.Last: client.SubscribeTrades(market, parameters.CancellationToken); break;
                case SubscribeQuoteType.Level2: client.SubscribeOrderBook(market, parameters.CancellationToken); break;
            }
        }
        /// <summary>
        /// Mirrors SubscribeSymbol: each subscribe type undoes the matching client subscription.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) {
            if (!markets.TryGetValue(parameters.SymbolId, out var market)) return;
            switch (parameters.SubscribeType) {
                case SubscribeQuoteType.Quote: client.UnsubscribeQuotes(market, parameters.CancellationToken); break;
                case SubscribeQuoteType.Last: client.UnsubscribeTrades(market, parameters.CancellationToken); break;
                case SubscribeQuoteType.Level2: client.UnsubscribeOrderBook(market, parameters.CancellationToken); break;
            }
        }
        private void LogSystem(string message) => Core.Instance.Loggers.Log(message, LoggingLevel.System, client.ConnectionName);
        /// <summary>
        /// Client error messages are written here at trading level, tagged with the client's
        /// connection name.
        /// </summary>
        private void LogTrading(string message) => Core.Instance.Loggers.Log(message, LoggingLevel.Trading, client.ConnectionName);
        /// <summary>
        /// Builds one DOMQuote snapshot per update and pushes nothing when HasChanges is false.
        /// Rows are interleaved up to the longer side, and each row is an array with the price at
        /// index 0 and the size at index 1. For example, with 3 asks and 2 bids the loop runs 3
        /// times, and the third pass adds only an ask.
        /// </summary>
        private void OnStreamData(QuavaBexMarket market, QuavaBexOrderBook orderBook) {
            if (!orderBook.HasChanges) return; var domQuote = new DOMQuote(market.Id, orderBook.Time);
            for (int count = Math.Max(orderBook.Bids.Length, orderBook.Asks.Length), i = 0; i < count; i++) {
                if (orderBook.Asks.Length > i) { var ask = orderBook.Asks[i]; domQuote.Asks.Add(CreateLevel2Quote(QuotePriceType.Ask, market, ref ask[0], ref ask[1], ref orderBook)); }
                if (orderBook.Bids.Length > i) { var bid = orderBook.Bids[i]; domQuote.Bids.Add(CreateLevel2Quote(QuotePriceType.Bid, market, ref bid[0], ref bid[1], ref orderBook)); }
            }
            base.PushMessage(domQuote);
        }
        /// <summary>
        /// Unlike the overload above, this pushes each bid and ask level as its own Level2Quote
        /// message instead of gathering them into a DOMQuote.
        /// </summary>
        private void OnLevel2Data(QuavaBexMarket market, QuavaBexOrderBook orderBook) {
            if (!orderBook.HasChanges) return;
            for (int count = Math.Max(orderBook.Bids.Length, orderBook.Asks.Length), i = 0; i < count; i++) {
                if (orderBook.Asks.Length > i) { var ask = orderBook.Asks[i]; base.PushMessage(CreateLevel2Quote(QuotePriceType.Ask, market, ref ask[0], ref ask[1], ref orderBook)); }
                if (orderBook.Bids.Length > i) { var bid = orderBook.Bids[i]; base.PushMessage(CreateLevel2Quote(QuotePriceType.Bid, market, ref bid[0], ref bid[1], ref orderBook)); }
            }
        }
        /// <summary>
        /// Each streamed trade becomes a Last tick with its trade id, aggressor side and quote
        /// asset volume, which is price times size.
        /// </summary>
        private void OnStreamData(QuavaBexMarket market, QuavaBexTrade trade) => base.PushMessage(new Last(market.Id, trade.Price, trade.Size, trade.Time) { TradeId = trade.TradeId, AggressorFlag = QuavaBexConverter.ToAggressorFlag(trade.Side), QuoteAssetVolume = trade.Price * trade.Size });
        private void OnStreamData(QuavaBexMarket market, QuavaBexQuote quote) => base.PushMessage(new Quote(market.Id, quote.BidPrice, quote.BidSize, quote.AskPrice, quote.AskSize, quote.Time));
        /// <summary>
        /// Builds a DayBar stamped with UpdateTime, or with the platform's current UTC time when
        /// UpdateTime is missing. includePrices decides whether best ask, best bid and last price
        /// are copied. The other statistics are set only when present, so missing fields stay at
        /// the DayBar defaults.
        /// </summary>
        private void OnStreamData(QuavaBexMarket market, QuavaBexMarketInfo info, bool includePrices) {
            var dayBar = new DayBar(market.Id, info.UpdateTime ?? Core.Instance.TimeUtils.DateTimeUtcNow);
            if (includePrices) {
                if (info.BestAsk.HasValue) dayBar.Ask = info.BestAsk.Value;
                if (info.BestBid.HasValue) dayBar.Bid = info.BestBid.Value;
                if (info.LastTradePrice.HasValue) dayBar.Last = info.LastTradePrice.Value;
            }
            if (info.AverageDailyVolume.HasValue) dayBar.Volume = info.AverageDailyVolume.Value;
            if (info.High24.HasValue) dayBar.High = info.High24.Value;
            if (info.Low24.HasValue) dayBar.Low = info.Low24.Value;
            if (info.OpenInterest.HasValue) dayBar.OpenInterest = info.OpenInterest.Value;
            if (info.Change24Premium.HasValue) dayBar.Change = info.Change24Premium.Value;
            // Change24Basis is a fraction and is turned into a percent; for example, 0.025 becomes
            // 2.5.
            if (info.Change24Basis.HasValue) dayBar.ChangePercentage = info.Change24Basis.Value * 100d;
            if (info.FundingRateBasis.HasValue) dayBar.FundingRate = info.FundingRateBasis.Value;
            base.PushMessage(dayBar);
        }
        /// <summary>
        /// Derived vendors may override this. Here it always returns true, because symbol has just
        /// been assigned a new object. LotStep and MinLot both equal MinOrder, and the tick size
        /// comes from a single VariableTick built from MinTick.
        /// </summary>
        protected virtual bool TryCreateSymbol(QuavaBexMarket market, out MessageSymbol symbol) {
            symbol = new MessageSymbol(market.Id) {
                Name = market.Id, SymbolType = QuavaBexConverter.ToSymbolType(market.ProductType!.Value), Description = QuavaBexConverter.ToSymbolName(market),
                QuotingType = SymbolQuotingType.Ticks, HistoryType = HistoryType.Last, DeltaCalculationType = DeltaCalculationType.INDIVIDUAL,
                ExchangeId = Strings.넑(), ProductAssetId = market.BaseCurrency, QuotingCurrencyAssetID = market.QuoteCurrency, LotSize = 1,
                LotStep = market.MinOrder!.Value, MinLot = market.MinOrder!.Value, VariableTickList = new List<VariableTick>() { new VariableTick(market.MinTick!.Value, 1d) },
                AllowCalculateRealtimeChange = false, AllowCalculateRealtimeTicks = false, AllowCalculateRealtimeVolume = false, AllowCalculateRealtimeTrades = false, AllowAbbreviatePriceByTickSize = true
            }; return symbol != null;
        }
        protected override IBalanceCalculator? CreateBalanceCalculator(Symbol symbol, Account account) => null;
        protected bool TryCreateAsset(string assetId, out MessageAsset asset) {
            // Every asset uses its id as its name and description and has a minimum change of
            // 1E-8. The result is always true.
            asset = new MessageAsset() { Id = assetId, Name = assetId, Description = assetId, MinimumChange = 1E-8 }; return asset != null;
        }
        private Level2Quote CreateLevel2Quote(QuotePriceType priceType, QuavaBexMarket market, ref double price, ref double size, ref QuavaBexOrderBook orderBook) {
            // The quote id is a side-specific prefix plus the price text, so updates on the same
            // side at the same price share one id. A size of 0 marks that level closed.
            var quoteId = (priceType == QuotePriceType.Ask ? Strings.낲() : Strings.낡()) + price.ToString();
            return new Level2Quote(priceType, market.Id, quoteId, price, size, orderBook.Time) {
                Closed = size == 0d
            };
        }
    }
}
