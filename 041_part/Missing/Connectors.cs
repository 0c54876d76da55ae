// The per-market connectors the entry vendor creates (AbstractConnector, HuobiSpotConnector, HuobiFuturesConnector,
// HuobiSwapConnector, HuobiSwapReverseConnector) were absent; written from their callers: each is a vendor of one
// market over its connection: instruments as symbols and assets, best bid/ask and trades over the market
// WebSocket, candles as bar history. Messages go up to the composite (HuobiConnectors), which relays them.
using HuobiGlobalFullVendor.API;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace HuobiGlobalFullVendor
{
    /// <summary>One instrument of a market as the connectors keep it.</summary>
    internal sealed class HuobiInstrument
    {
        public string Id { get; init; }
        public string BaseAsset { get; init; }
        public string QuoteAsset { get; init; }
        public double TickSize { get; init; }
        public double LotStep { get; init; }
        public double MinLot { get; init; }
        public double MaxLot { get; init; } = double.MaxValue;
        public double ContractSize { get; init; } = 1;
        public DateTime Expiration { get; init; }
        public SymbolType SymbolType { get; init; }
    }

    internal abstract class AbstractConnector : Vendor
    {
        protected const string EXCHANGE_ID = "1";
        private static readonly (Period Period, HuobiGlobalPeriod Huobi)[] Periods =
        {
            (Period.MIN1, HuobiGlobalPeriod.Min1), (Period.MIN5, HuobiGlobalPeriod.Min5), (Period.MIN15, HuobiGlobalPeriod.Min15),
            (Period.MIN30, HuobiGlobalPeriod.Min30), (Period.HOUR1, HuobiGlobalPeriod.Hour1), (Period.HOUR4, HuobiGlobalPeriod.Hour4),
            (Period.DAY1, HuobiGlobalPeriod.Day1), (Period.WEEK1, HuobiGlobalPeriod.Week1), (new Period(BasePeriod.Month, 1), HuobiGlobalPeriod.Month1)
        };

        protected readonly Dictionary<string, HuobiInstrument> instruments = new();
        private readonly Dictionary<string, int> topics = new();

        protected AbstractConnector(HuobiConnectionBase connection) => Connection = connection;

        internal HuobiConnectionBase Connection { get; }

        internal bool OwnsSymbol(string symbolId) => symbolId != null && instruments.ContainsKey(symbolId);

        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            var token = parameters.CancellationToken;
            try
            {
                instruments.Clear();
                foreach (var instrument in LoadInstruments(token))
                    instruments[instrument.Id] = instrument;
                Connection.OpenStream(token);
                Connection.Stream.Data += OnStreamData;
                return ConnectionResult.CreateSuccess(Connection.Endpoint.ConnectionName, null);
            }
            catch (Exception ex) when (token.IsCancellationRequested && ex is OperationCanceledException)
            {
                return ConnectionResult.CreateCancelled(Connection.Endpoint.ConnectionName);
            }
            catch (Exception ex)
            {
                return ConnectionResult.CreateFail(ex.Message, null);
            }
        }

        public override void Disconnect()
        {
            lock (topics)
                topics.Clear();
            Connection.CloseStream();
            base.Disconnect();
        }

        public override PingResult Ping() => new() { State = Connection.Stream?.IsOpen == true ? PingEnum.Connected : PingEnum.Disconnected };

        protected abstract IEnumerable<HuobiInstrument> LoadInstruments(CancellationToken token);

        protected abstract void OnTick(string symbolId, string channel, JToken tick);

        public override IList<MessageSymbol> GetSymbols(CancellationToken token) => instruments.Values.Select(CreateSymbol).ToList();

        protected virtual MessageSymbol CreateSymbol(HuobiInstrument instrument) => new(instrument.Id)
        {
            Name = instrument.Id.ToUpperInvariant(),
            Description = $"{instrument.BaseAsset}/{instrument.QuoteAsset}",
            SymbolType = instrument.SymbolType,
            ExchangeId = EXCHANGE_ID,
            HistoryType = HistoryType.Last,
            ProductAssetId = instrument.BaseAsset,
            QuotingCurrencyAssetID = instrument.QuoteAsset,
            TickSize = instrument.TickSize,
            LotSize = instrument.ContractSize,
            LotStep = instrument.LotStep,
            MinLot = instrument.MinLot,
            MaxLot = instrument.MaxLot,
            ExpirationDate = instrument.Expiration
        };

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => new()
        {
            SymbolTypes = instruments.Values.Select(i => i.SymbolType).Distinct().ToList()
        };

        public override IList<MessageAsset> GetAssets(CancellationToken token) => instruments.Values
            .SelectMany(i => new[] { i.BaseAsset, i.QuoteAsset })
            .Distinct()
            .Select(a => new MessageAsset { Id = a, Name = a, MinimumChange = 1e-8 })
            .ToList();

        public override IList<MessageExchange> GetExchanges(CancellationToken token) => new List<MessageExchange>
        {
            new() { Id = EXCHANGE_ID, ExchangeName = "Huobi" }
        };

        #region Stream

        protected abstract string[] TopicsOf(string symbolId, SubscribeQuoteType type);

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            foreach (var topic in TopicsOf(parameters.SymbolId, parameters.SubscribeType))
            {
                lock (topics)
                {
                    topics.TryGetValue(topic, out var count);
                    topics[topic] = count + 1;
                    if (count > 0)
                        continue;
                }
                Connection.Stream?.Subscribe(topic, parameters.CancellationToken);
            }
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            foreach (var topic in TopicsOf(parameters.SymbolId, parameters.SubscribeType))
            {
                lock (topics)
                {
                    if (!topics.TryGetValue(topic, out var count))
                        continue;
                    if (count > 1)
                    {
                        topics[topic] = count - 1;
                        continue;
                    }
                    topics.Remove(topic);
                }
                Connection.Stream?.Unsubscribe(topic, parameters.CancellationToken);
            }
        }

        /// <summary>A push's topic is "market.{symbol}.{channel}".</summary>
        private void OnStreamData(string topic, JToken tick)
        {
            var parts = topic.Split('.', 3);
            if (parts.Length < 3)
                return;
            var symbolId = instruments.Keys.FirstOrDefault(k => string.Equals(k, parts[1], StringComparison.OrdinalIgnoreCase));
            if (symbolId != null)
                OnTick(symbolId, parts[2], tick);
        }

        protected void PushTrades(string symbolId, JToken tick)
        {
            foreach (var trade in tick["data"] ?? new JArray())
            {
                var side = (string)trade["direction"];
                PushMessage(new Last(symbolId, (double)trade["price"], (double)trade["amount"], DateTimeOffset.FromUnixTimeMilliseconds((long)trade["ts"]).UtcDateTime)
                {
                    TradeId = (string)(trade["tradeId"] ?? trade["id"]),
                    AggressorFlag = side == "buy" ? AggressorFlag.Buy : side == "sell" ? AggressorFlag.Sell : AggressorFlag.NotSet
                });
            }
        }

        #endregion

        #region History

        public override HistoryMetadata GetHistoryMetadata(CancellationToken token) => new()
        {
            AllowedAggregations = new[] { HistoryAggregationIds.Time },
            AllowedPeriodsHistoryAggregationTime = Periods.Select(p => p.Period).ToArray(),
            AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last }
        };

        /// <summary>Candles of the range, oldest first; the period must be one the exchange serves.</summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters parameters)
        {
            var result = new List<IHistoryItem>();
            if (parameters.Aggregation is not HistoryAggregationTime time || !instruments.ContainsKey(parameters.SymbolId))
                return result;
            var match = Periods.FirstOrDefault(p => p.Period == time.Period);
            if (match.Period != time.Period)
                return result;

            var period = JsonConvert.SerializeObject(match.Huobi).Trim('"');
            var json = Connection.Get(Connection.KlinePath, KlineQuery(parameters.SymbolId, period, parameters.FromTime, parameters.ToTime), parameters.CancellationToken);
            var candles = json.ToObject<HuobiGlobalAPICandle<HuobiGlobalDirectionCandle[]>>().Data ?? Array.Empty<HuobiGlobalDirectionCandle>();
            foreach (var candle in candles.Where(c => c.Time >= parameters.FromTime && c.Time < parameters.ToTime).OrderBy(c => c.Id))
            {
                result.Add(new HistoryItemBar
                {
                    TicksLeft = candle.Time.Ticks,
                    Open = candle.Open,
                    High = candle.High,
                    Low = candle.Low,
                    Close = candle.Close,
                    Volume = CandleVolume(candle),
                    Ticks = candle.Ticks
                });
            }

            return result;
        }

        /// <summary>The derivative markets take a range in seconds; the spot market only the newest candles.</summary>
        protected virtual IEnumerable<KeyValuePair<string, string>> KlineQuery(string symbolId, string period, DateTime from, DateTime to) => new Dictionary<string, string>
        {
            [Connection.KlineSymbolParameter] = symbolId,
            ["period"] = period,
            ["from"] = new DateTimeOffset(from).ToUnixTimeSeconds().ToString(),
            ["to"] = new DateTimeOffset(to).ToUnixTimeSeconds().ToString()
        };

        /// <summary>Derivatives: volume in contracts ("vol").</summary>
        protected virtual double CandleVolume(HuobiGlobalDirectionCandle candle) => candle.Volume;

        #endregion

        protected static double Step(int precision) => Math.Pow(10, -precision);
    }

    internal class HuobiSpotConnector : AbstractConnector
    {
        public HuobiSpotConnector(HuobiApiConnection connection) : base(connection) { }

        protected override IEnumerable<HuobiInstrument> LoadInstruments(CancellationToken token)
        {
            foreach (var item in Connection.Get(Connection.SymbolsPath, null, token)["data"] ?? new JArray())
            {
                var state = item["state"]?.ToObject<HuobiSymbolState>() ?? HuobiSymbolState.Online;
                if (state != HuobiSymbolState.Online)
                    continue;
                yield return new HuobiInstrument
                {
                    Id = (string)item["symbol"],
                    BaseAsset = ((string)item["base-currency"]).ToUpperInvariant(),
                    QuoteAsset = ((string)item["quote-currency"]).ToUpperInvariant(),
                    TickSize = Step((int)item["price-precision"]),
                    LotStep = Step((int)item["amount-precision"]),
                    MinLot = (double?)item["min-order-amt"] ?? Step((int)item["amount-precision"]),
                    MaxLot = (double?)item["max-order-amt"] ?? double.MaxValue,
                    SymbolType = SymbolType.Crypto
                };
            }
        }

        protected override string[] TopicsOf(string symbolId, SubscribeQuoteType type) => type switch
        {
            SubscribeQuoteType.Quote => new[] { $"market.{symbolId}.bbo" },
            SubscribeQuoteType.Last => new[] { $"market.{symbolId}.trade.detail" },
            _ => Array.Empty<string>()
        };

        protected override void OnTick(string symbolId, string channel, JToken tick)
        {
            if (channel == "bbo")
                PushMessage(new Quote(symbolId, (double)tick["bid"], (double)tick["bidSize"], (double)tick["ask"], (double)tick["askSize"],
                    DateTimeOffset.FromUnixTimeMilliseconds((long)tick["quoteTime"]).UtcDateTime));
            else if (channel == "trade.detail")
                PushTrades(symbolId, tick);
        }

        /// <summary>The spot candle route serves the newest candles only (up to 2000); the range is cut afterwards.</summary>
        protected override IEnumerable<KeyValuePair<string, string>> KlineQuery(string symbolId, string period, DateTime from, DateTime to) => new Dictionary<string, string>
        {
            ["symbol"] = symbolId,
            ["period"] = period,
            ["size"] = "2000"
        };

        /// <summary>Spot: volume in the base asset ("amount").</summary>
        protected override double CandleVolume(HuobiGlobalDirectionCandle candle) => candle.Amount;
    }

    /// <summary>The three derivative markets: contract lists, bbo with [price, size] pairs, trades, candles by range.</summary>
    internal abstract partial class HuobiDerivativeConnector : AbstractConnector
    {
        protected HuobiDerivativeConnector(HuobiConnectionBase connection) : base(connection) { }

        /// <summary>A contract of the market's list, read into the part's model of that market's contracts.</summary>
        protected abstract HuobiGlobalDirectionSymbol ReadContract(JToken item);

        protected abstract string SettleAsset(HuobiGlobalDirectionSymbol contract);

        protected override IEnumerable<HuobiInstrument> LoadInstruments(CancellationToken token)
        {
            foreach (var item in Connection.Get(Connection.SymbolsPath, null, token)["data"] ?? new JArray())
            {
                var contract = ReadContract(item);
                if (contract.ContractStatus != HuobiGlobalFutureContractStatus.Listing)
                    continue;
                yield return new HuobiInstrument
                {
                    Id = contract.HuobiSymbolId,
                    BaseAsset = contract.BaseCurrency.ToUpperInvariant(),
                    QuoteAsset = SettleAsset(contract),
                    TickSize = contract.PriceTick,
                    ContractSize = contract.ContractSize,
                    LotStep = 1,
                    MinLot = 1,
                    Expiration = contract.DelivetyTimeUTC,
                    SymbolType = contract.DeliveryTime.HasValue ? SymbolType.Futures : SymbolType.Swap
                };
            }
        }

        protected override string[] TopicsOf(string symbolId, SubscribeQuoteType type) => type switch
        {
            SubscribeQuoteType.Quote => new[] { $"market.{symbolId}.bbo" },
            SubscribeQuoteType.Last => new[] { $"market.{symbolId}.trade.detail" },
            _ => Array.Empty<string>()
        };

        protected override void OnTick(string symbolId, string channel, JToken tick)
        {
            if (channel == "bbo")
            {
                var bid = tick["bid"] as JArray;
                var ask = tick["ask"] as JArray;
                PushMessage(new Quote(symbolId, bid == null ? double.NaN : (double)bid[0], bid == null ? double.NaN : (double)bid[1],
                    ask == null ? double.NaN : (double)ask[0], ask == null ? double.NaN : (double)ask[1],
                    DateTimeOffset.FromUnixTimeMilliseconds((long)tick["ts"]).UtcDateTime));
            }
            else if (channel == "trade.detail")
                PushTrades(symbolId, tick);
        }
    }

    internal class HuobiFuturesConnector : HuobiDerivativeConnector
    {
        public HuobiFuturesConnector(HuobiApifConnection connection) : base(connection) { }

        protected override HuobiGlobalDirectionSymbol ReadContract(JToken item) => item.ToObject<HuobiGlobalDirectionFutureSymbol>();

        /// <summary>Coin-margined futures settle in their own coin.</summary>
        protected override string SettleAsset(HuobiGlobalDirectionSymbol contract) => contract.BaseCurrency.ToUpperInvariant();
    }

    internal class HuobiSwapConnector : HuobiDerivativeConnector
    {
        public HuobiSwapConnector(HuobiApisConnection connection) : base(connection) { }

        protected override HuobiGlobalDirectionSymbol ReadContract(JToken item) => item.ToObject<Protocol.REST.HuobiSwapSymbol>();

        /// <summary>Linear swaps settle in USDT, their model's quote.</summary>
        protected override string SettleAsset(HuobiGlobalDirectionSymbol contract) => contract.QuoteCurrency;
    }

    internal class HuobiSwapReverseConnector : HuobiDerivativeConnector
    {
        public HuobiSwapReverseConnector(HuobiApiiConnection connection) : base(connection) { }

        protected override HuobiGlobalDirectionSymbol ReadContract(JToken item) => item.ToObject<HuobiSwapSymbol>();

        /// <summary>Inverse swaps settle in their own coin.</summary>
        protected override string SettleAsset(HuobiGlobalDirectionSymbol contract) => contract.BaseCurrency.ToUpperInvariant();
    }
}
