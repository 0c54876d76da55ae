using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace CryptoComVendor.Protocol.V2
{
    /// <summary>
    /// One market's data client inside the composite (written from Connect's calls): connect loads the
    /// instruments, which become the symbols; history comes as candles.
    /// </summary>
    internal class MarketDataClient : ExchangeClient
    {
        protected readonly PublicApi api;
        protected readonly Dictionary<string, ExchangeSymbol> symbols = new Dictionary<string, ExchangeSymbol>();
        private readonly SymbolType symbolType;

        public MarketDataClient(PublicApi api, SymbolType symbolType)
        {
            this.api = api;
            this.symbolType = symbolType;
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            try
            {
                foreach (JToken item in api.GetInstruments(connectRequestParameters.CancellationToken))
                    symbols[(string)item["id"]] = new ExchangeSymbol { Id = (string)item["id"], Base = (string)item["base"], Quote = (string)item["quote"] };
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
            base.Disconnect();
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

    internal class SpotMarketDataClient : MarketDataClient
    {
        public SpotMarketDataClient(SpotPublicApi api, bool isLive) : base(api, SymbolType.Crypto) { }
    }

    internal class DerivativeMarketDataClient : MarketDataClient
    {
        public DerivativeMarketDataClient(DerivativePublicApi api) : base(api, SymbolType.Futures) { }
    }
}
