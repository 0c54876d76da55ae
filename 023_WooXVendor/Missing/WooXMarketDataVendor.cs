using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WooXVendor.Models;

namespace WooXVendor
{
    /// <summary>
    /// The market data side of the exchange connection (the base of WooXTradingVendor): on Connect it loads the
    /// instruments and tokens over the public REST API, then serves them as symbols and assets, turns the market
    /// stream's trades, tickers, book and mark prices of the subscribed symbols into messages and loads history
    /// (klines for time aggregations, market trades for ticks).
    /// </summary>
    internal class WooXMarketDataVendor : Vendor
    {
        private const string ExchangeId = "1";

        private static readonly (Period Period, WooXCandlePeriod CandlePeriod)[] Periods =
        {
            (Period.MIN1, WooXCandlePeriod.Minute1), (Period.MIN5, WooXCandlePeriod.Minute5), (Period.MIN15, WooXCandlePeriod.Minute15),
            (Period.MIN30, WooXCandlePeriod.Minute30), (Period.HOUR1, WooXCandlePeriod.Hour1), (Period.HOUR4, WooXCandlePeriod.Hour4),
            (Period.HOUR12, WooXCandlePeriod.Hour12), (Period.DAY1, WooXCandlePeriod.Day1), (Period.WEEK1, WooXCandlePeriod.Week1),
            (Period.MONTH1, WooXCandlePeriod.Month1)
        };

        private readonly WooXApiClient apiClient;
        private readonly Connection.WooXConnector connector;

        /// <summary>The instruments loaded on Connect, by their id.</summary>
        protected readonly IDictionary<string, WooXSymbol> Symbols = new Dictionary<string, WooXSymbol>();

        /// <summary>The tokens loaded on Connect, by their balance token.</summary>
        protected readonly IDictionary<string, WooXAsset> BalanceTokens = new Dictionary<string, WooXAsset>();

        public string ConnectionName { get; protected set; }

        public WooXMarketDataVendor(WooXApiClient apiClient)
        {
            this.apiClient = apiClient;
            this.connector = apiClient.Connector;
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var token = connectRequestParameters.CancellationToken;
            if (!this.connector.Connect(token, out string error))
                return ConnectionResult.CreateFail(error);

            var symbols = this.connector.GetSymbols(token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled();
            foreach (var symbol in symbols)
            {
                if (!string.IsNullOrEmpty(symbol.SymbolId))
                    this.Symbols[symbol.SymbolId] = symbol;
            }

            var assets = this.connector.GetAssets(token, out error);
            if (!string.IsNullOrEmpty(error))
                return ConnectionResult.CreateFail(error);
            if (token.IsCancellationRequested)
                return ConnectionResult.CreateCancelled();
            foreach (var asset in assets)
            {
                var id = asset.BalanceToken ?? asset.Token;
                if (!string.IsNullOrEmpty(id))
                    this.BalanceTokens[id] = asset;
            }

            return ConnectionResult.CreateSuccess();
        }

        public override void OnConnected(CancellationToken token)
        {
            this.connector.TradeReceived += this.OnTrade;
            this.connector.QuoteReceived += this.OnQuote;
            this.connector.MarkPriceReceived += this.OnMarkPrice;
            this.connector.TickerReceived += this.OnTicker;
            this.connector.OrderBookResynced += this.OnOrderBookSnapshot;
            this.connector.OrderBookUpdated += this.OnOrderBookUpdate;
            base.OnConnected(token);
        }

        public override void Disconnect()
        {
            this.connector.TradeReceived -= this.OnTrade;
            this.connector.QuoteReceived -= this.OnQuote;
            this.connector.MarkPriceReceived -= this.OnMarkPrice;
            this.connector.TickerReceived -= this.OnTicker;
            this.connector.OrderBookResynced -= this.OnOrderBookSnapshot;
            this.connector.OrderBookUpdated -= this.OnOrderBookUpdate;
            this.connector.Disconnect();
            this.Symbols.Clear();
            this.BalanceTokens.Clear();
            base.Disconnect();
        }

        public override PingResult Ping()
        {
            return new PingResult
            {
                State = this.connector.IsConnected ? PingEnum.Connected : PingEnum.Disconnected,
                RoundTripTime = this.connector.RoundTripTime
            };
        }

        public override IList<MessageRule> GetRules(CancellationToken token) => new List<MessageRule>();

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
            => new List<MessageExchange> { new MessageExchange { Id = ExchangeId, ExchangeName = Common.Constants.VendorInternalName } };

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
            => new MessageSymbolTypes { SymbolTypes = new List<SymbolType> { SymbolType.Crypto, SymbolType.Swap } };

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var result = new List<MessageAsset>();
            foreach (var asset in this.BalanceTokens.Values)
            {
                var id = asset.BalanceToken ?? asset.Token;
                var message = new MessageAsset { Id = id, Name = id };
                if (asset.Decimals.HasValue)
                    message.MinimumChange = Math.Pow(10, -asset.Decimals.Value);
                result.Add(message);
            }

            // The quoting and base assets of the instruments are assets too, where the token list lacks them.
            foreach (var id in this.Symbols.Values.SelectMany(s => new[] { s.BaseAsset, s.QuoteAsset }).Where(a => a != null).Distinct())
            {
                if (!this.BalanceTokens.ContainsKey(id))
                    result.Add(new MessageAsset { Id = id, Name = id });
            }

            return result;
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
            => this.Symbols.Values.Select(this.CreateMessageSymbol).ToList();

        private MessageSymbol CreateMessageSymbol(WooXSymbol symbol)
        {
            var message = new MessageSymbol(symbol.SymbolId)
            {
                Name = symbol.SymbolId,
                Description = symbol.BaseAsset + "/" + symbol.QuoteAsset,
                SymbolType = symbol.SymbolType == WooXSymbolType.Futures ? SymbolType.Swap : SymbolType.Crypto,
                ProductAssetId = symbol.BaseAsset,
                QuotingCurrencyAssetID = symbol.QuoteAsset,
                ExchangeId = ExchangeId,
                HistoryType = HistoryType.Last,
                LotSize = 1,
                NettingType = symbol.SymbolType == WooXSymbolType.Futures ? NettingType.OnePosition : NettingType.Default,
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeVolume = false,
                AllowCalculateRealtimeTicks = false
            };
            if (symbol.BaseMin.HasValue)
                message.MinLot = symbol.BaseMin.Value;
            if (symbol.BaseMax.HasValue)
                message.MaxLot = symbol.BaseMax.Value;
            if (symbol.BaseTick.HasValue)
                message.LotStep = message.NotionalValueStep = symbol.BaseTick.Value;
            if (symbol.QuoteTick.HasValue)
            {
                message.TickSize = symbol.QuoteTick.Value;
                message.VariableTickList = new List<VariableTick> { new VariableTick(symbol.QuoteTick.Value) };
            }
            return message;
        }

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => this.UpdateSubscription(parameters, true);

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => this.UpdateSubscription(parameters, false);

        private void UpdateSubscription(SubscribeQuotesParameters parameters, bool subscribe)
        {
            if (!this.Symbols.TryGetValue(parameters.SymbolId, out var symbol))
                return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    if (subscribe) this.connector.SubscribeQuotes(symbol); else this.connector.UnsubscribeQuotes(symbol);
                    break;
                case SubscribeQuoteType.Last:
                    if (subscribe) this.connector.SubscribeTrades(symbol); else this.connector.UnsubscribeTrades(symbol);
                    break;
                case SubscribeQuoteType.Level2:
                    if (subscribe) this.connector.SubscribeOrderBook(symbol); else this.connector.UnsubscribeOrderBook(symbol);
                    break;
                case SubscribeQuoteType.Mark:
                    if (subscribe) this.connector.SubscribeMarkPrice(symbol); else this.connector.UnsubscribeMarkPrice(symbol);
                    break;
            }
        }

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return new HistoryMetadata
            {
                AllowedAggregations = new[] { HistoryAggregationIds.Time, HistoryAggregationIds.Tick },
                AllowedPeriodsHistoryAggregationTime = Periods.Select(p => p.Period).ToArray(),
                AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
                AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last },
                DownloadingStep_Tick = TimeSpan.FromHours(1)
            };
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var result = new List<IHistoryItem>();
            if (!this.Symbols.TryGetValue(requestParameters.SymbolId, out var symbol))
                return result;

            var token = requestParameters.CancellationToken;
            string error;
            switch (requestParameters.Aggregation)
            {
                case HistoryAggregationTime time:
                {
                    var period = Periods.Where(p => p.Period == time.Period).Select(p => (WooXCandlePeriod?)p.CandlePeriod).FirstOrDefault();
                    if (period == null)
                        return result;
                    var candles = this.connector.GetHistoryCandles(symbol, period.Value, requestParameters.FromTime, requestParameters.ToTime, token, out error);
                    foreach (var candle in candles.OrderBy(c => c.StartTime))
                    {
                        if (candle.StartTime < requestParameters.FromTime || candle.StartTime >= requestParameters.ToTime)
                            continue;
                        result.Add(new HistoryItemBar
                        {
                            TicksLeft = candle.StartTime.Ticks,
                            Open = candle.Open ?? double.NaN,
                            High = candle.High ?? double.NaN,
                            Low = candle.Low ?? double.NaN,
                            Close = candle.Close ?? double.NaN,
                            Volume = candle.Volume ?? 0
                        });
                    }
                    break;
                }
                case HistoryAggregationTick:
                {
                    var trades = this.connector.GetHistoryTrades(symbol, requestParameters.FromTime, requestParameters.ToTime, token, out error);
                    long lastTicks = 0;
                    foreach (var trade in trades.OrderBy(t => t.Time))
                    {
                        // Trades of one time keep their order: each gets a tick past the one before.
                        long ticks = Math.Max((trade.Time ?? default).Ticks, lastTicks + 1);
                        result.Add(new HistoryItemLast
                        {
                            TicksLeft = ticks,
                            Price = trade.Price ?? double.NaN,
                            Volume = trade.Qty ?? 0,
                            AggressorFlag = ToAggressorFlag(trade.Side)
                        });
                        lastTicks = ticks;
                    }
                    break;
                }
                default:
                    return result;
            }

            if (!string.IsNullOrEmpty(error))
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
            return result;
        }

        private static AggressorFlag ToAggressorFlag(WooXSide? side)
            => side == WooXSide.BUY ? AggressorFlag.Buy : side == WooXSide.SELL ? AggressorFlag.Sell : AggressorFlag.NotSet;

        private static DateTime TimeOrNow(DateTime time) => time == default ? TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow : time;

        private void OnTrade(WooXSymbol symbol, WooXTradeUpdate trade)
        {
            if (!trade.Price.HasValue)
                return;
            this.PushMessage(new Last(symbol.SymbolId, trade.Price.Value, trade.Qty ?? 0, TimeOrNow(trade.Time ?? default))
            {
                AggressorFlag = ToAggressorFlag(trade.Side)
            });
        }

        private void OnQuote(WooXSymbol symbol, WooXQuote quote)
        {
            this.PushMessage(new Quote(symbol.SymbolId, quote.BidPrice ?? double.NaN, quote.BidSize ?? double.NaN, quote.AskPrice ?? double.NaN, quote.AskSize ?? double.NaN, TimeOrNow(quote.Time)));
        }

        private void OnMarkPrice(WooXSymbol symbol, WooXPriceUpdate markPrice)
        {
            if (markPrice.Price.HasValue)
                this.PushMessage(new Mark(symbol.SymbolId, TimeOrNow(markPrice.Time), markPrice.Price.Value));
        }

        /// <summary>A ticker is the symbol's day bar (with its open interest and funding rate, where the stream gave them).</summary>
        private void OnTicker(WooXSymbol symbol, WooXTicker ticker, WooXOpenInterest openInterest, WooXFundingRate fundingRate, bool isFirstTicker)
        {
            var dayBar = new DayBar(symbol.SymbolId, TimeOrNow(ticker.Time));
            if (ticker.Open.HasValue)
                dayBar.Open = ticker.Open.Value;
            if (ticker.High.HasValue)
                dayBar.High = ticker.High.Value;
            if (ticker.Low.HasValue)
                dayBar.Low = ticker.Low.Value;
            if (ticker.Volume.HasValue)
                dayBar.Volume = ticker.Volume.Value;
            if (ticker.Close.HasValue)
            {
                dayBar.Last = ticker.Close.Value;
                if (ticker.Open.HasValue)
                {
                    dayBar.Change = ticker.Close.Value - ticker.Open.Value;
                    if (ticker.Open.Value != 0)
                        dayBar.ChangePercentage = dayBar.Change * 100 / ticker.Open.Value;
                }
            }
            if (openInterest?.Price != null)
                dayBar.OpenInterest = openInterest.Price.Value;
            if (fundingRate?.Price != null)
                dayBar.FundingRate = fundingRate.Price.Value;
            this.PushMessage(dayBar);
        }

        /// <summary>The rebuilt book replaces the symbol's book.</summary>
        private void OnOrderBookSnapshot(WooXSymbol symbol, WooXOrderBookSnapshot orderBook)
        {
            var time = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
            var dom = new DOMQuote(symbol.SymbolId, time);
            foreach (var level in orderBook.Asks)
                dom.Asks.Add(CreateLevel(symbol, level, QuotePriceType.Ask, time));
            foreach (var level in orderBook.Bids)
                dom.Bids.Add(CreateLevel(symbol, level, QuotePriceType.Bid, time));
            this.PushMessage(dom);
        }

        /// <summary>A change of the book: one level message per changed level (a quantity of 0 closes it).</summary>
        private void OnOrderBookUpdate(WooXSymbol symbol, WooXOrderBookSnapshot update)
        {
            var time = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
            foreach (var level in update.Asks)
                this.PushMessage(CreateLevel(symbol, level, QuotePriceType.Ask, time));
            foreach (var level in update.Bids)
                this.PushMessage(CreateLevel(symbol, level, QuotePriceType.Bid, time));
        }

        private static Level2Quote CreateLevel(WooXSymbol symbol, double[] level, QuotePriceType priceType, DateTime time)
        {
            var price = level[0];
            var size = level[1];
            return new Level2Quote(priceType, symbol.SymbolId, price.ToString(System.Globalization.CultureInfo.InvariantCulture), price, size, time)
            {
                Closed = size == 0
            };
        }
    }
}
