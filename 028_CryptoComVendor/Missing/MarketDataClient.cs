using Clients;
using CryptoComVendor.API.Enums;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>
    /// One market's data client inside the composite (written from Connect's calls): connect loads the
    /// instruments, which become the symbols; history comes as candles. Quotes, trades and the book stream
    /// through the market's WebSocket client from the part's Clients/ (made at Connect from the settings).
    /// </summary>
    internal class MarketDataClient : ExchangeClient
    {
        protected readonly PublicApi api;
        protected readonly Dictionary<string, ExchangeSymbol> symbols = new Dictionary<string, ExchangeSymbol>();
        private readonly SymbolType symbolType;
        private readonly Func<ClientSettings, ApiClient> createStream;
        protected ApiClient stream;

        public MarketDataClient(PublicApi api, SymbolType symbolType, Func<ClientSettings, ApiClient> createStream)
        {
            this.api = api;
            this.symbolType = symbolType;
            this.createStream = createStream;
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            try
            {
                foreach (JToken item in api.GetInstruments(connectRequestParameters.CancellationToken))
                {
                    // A derivatives market's symbols are DerivativeSymbol (the balance calculator reckons them with leverage).
                    var symbol = symbolType == SymbolType.Crypto ? new ExchangeSymbol() : new 냶.DerivativeSymbol();
                    symbol.Id = (string)item["id"];
                    symbol.Base = (string)item["base"];
                    symbol.Quote = (string)item["quote"];
                    symbol.PriceTickSize = (double?)item["tick_size"];
                    symbol.IsIndex = (bool?)item["is_index"] ?? false;
                    symbol.MarginTradingEnabled = (bool?)item["margin_trading_enabled"] ?? false;
                    symbols[symbol.Id] = symbol;
                }
                if (stream == null)
                {
                    stream = createStream(api.Settings);
                    Hook(stream);
                }
                if (!stream.Connect(connectRequestParameters.CancellationToken, out string error))
                    return ConnectionResult.CreateFail(error);
            }
            catch (Exception ex)
            {
                return ConnectionResult.CreateFail(ex.GetBaseException().Message);
            }
            IsConnected = true;
            return ConnectionResult.CreateSuccess(string.Empty);
        }

        public override void Disconnect()
        {
            IsConnected = false;
            stream?.Disconnect();
            base.Disconnect();
        }

        protected void Hook(ApiClient client)
        {
            client.QuoteUpdated += OnQuote;
            client.TradeUpdated += OnTrade;
            client.BookUpdated += OnBook;
            // The spot client's own channel events (raised on its channel names) give the same pushes.
            if (client is SpotApiClient spot)
            {
                spot.TradeReceived += OnTrade;
                spot.QuoteReceived += OnQuote;
            }
        }

        /// <summary>A symbol's quotes come from the top of its book, trades as lasts, the book as a DOM snapshot.</summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters p)
        {
            if (GetSymbol(p.SymbolId) != null && Channel(p.SubscribeType) is ChannelType channel)
                stream.Subscribe(StreamSymbol(p.SymbolId), channel, false);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters p)
        {
            if (GetSymbol(p.SymbolId) != null && Channel(p.SubscribeType) is ChannelType channel)
                stream.Unsubscribe(StreamSymbol(p.SymbolId), channel, false);
        }

        protected virtual VendorSymbol StreamSymbol(string id) => new VendorSymbol(id);

        private static ChannelType? Channel(SubscribeQuoteType type) => type switch
        {
            SubscribeQuoteType.Quote => ChannelType.Quote,
            SubscribeQuoteType.Last => ChannelType.Trade,
            SubscribeQuoteType.Level2 => ChannelType.Book,
            _ => null,
        };

        protected void OnQuote(VendorSymbol symbol, QuoteUpdate q)
        {
            if (q.Bids?.Length > 0 && q.Asks?.Length > 0)
                PushMessage(new Quote(symbol.Id, q.Bids[0].Price, q.Bids[0].Quantity, q.Asks[0].Price, q.Asks[0].Quantity, q.Time));
        }

        protected void OnTrade(VendorSymbol symbol, TradeUpdate t) =>
            PushMessage(new Last(symbol.Id, t.Price, t.Quantity, t.Time)
            {
                TradeId = t.Id,
                AggressorFlag = t.Side == CryptoComSide.Buy ? AggressorFlag.Buy : AggressorFlag.Sell,
            });

        protected void OnBook(VendorSymbol symbol, QuoteUpdate b)
        {
            var dom = new DOMQuote(symbol.Id, b.Time);
            dom.Bids.AddRange((b.Bids ?? []).Select(l => new Level2Quote(QuotePriceType.Bid, symbol.Id, l.Price.ToString(), l.Price, l.Quantity, b.Time)));
            dom.Asks.AddRange((b.Asks ?? []).Select(l => new Level2Quote(QuotePriceType.Ask, symbol.Id, l.Price.ToString(), l.Price, l.Quantity, b.Time)));
            PushMessage(dom);
        }

        public override PingResult Ping() => new PingResult { State = IsConnected ? PingEnum.Connected : PingEnum.Disconnected };

        public override ExchangeSymbol GetSymbol(string symbolId) => symbols.TryGetValue(symbolId, out var s) ? s : null;

        public override IList<MessageAsset> GetAssets(CancellationToken token) =>
            symbols.Values.SelectMany(s => new[] { s.Base, s.Quote }).Distinct().Select(a => new MessageAsset { Id = a, Name = a }).ToList();

        public override IList<MessageSymbol> GetSymbols(CancellationToken token) =>
            symbols.Values.Select(s => new MessageSymbol(s.Id)
            {
                Name = s.Id,
                ProductAssetId = s.Base,
                QuotingCurrencyAssetID = s.Quote,
                SymbolType = symbolType,
                ExchangeId = a.o.냇(),
                HistoryType = HistoryType.Last,
            }).ToList<MessageSymbol>();

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) => new HistoryMetadata
        {
            AllowedAggregations = new[] { HistoryAggregationIds.Time },
            AllowedPeriodsHistoryAggregationTime = new[] { Period.MIN1, Period.HOUR1, Period.DAY1 },
            AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
            AllowedHistoryTypesHistoryAggregationTick = new HistoryType[0],
        };

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters p)
        {
            var period = (p.Aggregation as HistoryAggregationTime)?.Period ?? Period.MIN1;
            string name = period == Period.DAY1 ? "1D" : period == Period.HOUR1 ? "1h" : "1m";
            return api.GetCandles(p.SymbolId, name, p.FromTime, p.ToTime, p.CancellationToken)
                .Select(c => (IHistoryItem)new HistoryItemBar
                {
                    TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds((long)c["t"]).UtcDateTime.Ticks,
                    Open = (double)c["o"], High = (double)c["h"], Low = (double)c["l"], Close = (double)c["c"], Volume = (double)c["v"],
                }).ToList();
        }
    }
}
