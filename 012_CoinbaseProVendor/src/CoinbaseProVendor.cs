/*
 * Adapts a Coinbase client to the trading platform's Vendor contract. The constructor registers
 * one handler per kind of streamed data, and each handler turns trades, quotes, day bars,
 * order-book snapshots and changes, or error text into a platform message raised through the
 * MessageAdded event. Connect fills two dictionaries with products and assets, and GetSymbols and
 * GetAssets later convert these without calling the client again, so Connect must succeed first.
 * LoadHistory pages backward through trades or candles, retrying throttled requests. For requests
 * ending near the current time, LoadDayToday builds the newest stretch by aggregating finer data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using System.Net.NetworkInformation;
using CoinbaseProVendor.API;
using CoinbaseProVendor.Base;
using CoinbaseProVendor.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace CoinbaseProVendor
{
    internal class CoinbaseProVendor : Vendor
    {
        protected CoinbaseClient coinbaseClient;
        /// <summary>
        /// Products keyed by Id, filled by Connect and read by GetSymbols; a later entry with the
        /// same Id replaces the earlier one.
        /// </summary>
        protected Dictionary<string, CoinbaseProductDetails> coinbaseProducts;
        /// <summary>
        /// Assets keyed by Id, filled by Connect and read by GetAssets.
        /// </summary>
        protected Dictionary<string, CoinbaseProduct> coinbaseCurrencies;

        /// <summary>
        /// Raised by Add for every converted message; with no subscriber the message is dropped.
        /// </summary>
        public event Action<Message> MessageAdded;

        public CoinbaseProVendor(CoinbaseClient client)
        {
            coinbaseClient = client;
            // Each AddQuote call registers one handler, and the overload is picked by the delegate
            // type passed.
            coinbaseClient.AddQuote(new Action<ICoinbaseDayBar, bool>(HandleTicker));
            coinbaseClient.AddQuote(new Action<ICoinbaseQuote>(HandleQuote));
            coinbaseClient.AddQuote(new Action<ICoinbaseTrade>(HandleTrade));
            coinbaseClient.AddQuote(new Action<CoinbaseLevel2Snaphot>(HandleSnapshot));
            coinbaseClient.AddQuote(new Action<CoinbaseLevel2ChangeMessage>(HandleOrderbook));
            coinbaseClient.AddQuote(new Action<string>(HandleError));
            coinbaseProducts = new Dictionary<string, CoinbaseProductDetails>();
            coinbaseCurrencies = new Dictionary<string, CoinbaseProduct>();
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var cancellationToken = connectRequestParameters.CancellationToken;

            // Checked before any network work, so a request already cancelled makes no calls.
            if (cancellationToken.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Resources.msg_connectionCancelled);

            if (!coinbaseClient.Connect(connectRequestParameters.CancellationToken))
                return ConnectionResult.CreateFail(Resources.msg_connectionFailed);

            // A null response counts as success; only a non-null response with a status other than
            // 200 aborts the connection.
            var products = coinbaseClient.GetSymbols(cancellationToken, out var r);
            if (r != null && r.StatusCode != (int)HttpStatusCode.OK)
                return ConnectionResult.CreateFail(r.ErrorMessage);

            // Indexer assignment overwrites a duplicate Id instead of throwing, and entries from
            // an earlier Connect stay in the dictionary.
            foreach (var product in products)
                coinbaseProducts[product.Id] = product;

            var currencies = coinbaseClient.GetAssets(cancellationToken, out r);
            if (r != null && r.StatusCode != (int)HttpStatusCode.OK)
                return ConnectionResult.CreateFail(r.ErrorMessage);

            foreach (var currency in currencies)
                coinbaseCurrencies[currency.Id] = currency;

            // Checked again after both downloads, because cancellation may arrive while they run.
            if (cancellationToken.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Resources.msg_connectionCancelled);

            return ConnectionResult.CreateSuccess(Resources.msg_connectionCancelled);
        }

        public override void Disconnect()
            => coinbaseClient.Disconnect();

        /// <summary>
        /// Starts as Disconnected. A successful network ping sets the round-trip time, but the
        /// state becomes Connected only when the client also reports being connected.
        /// </summary>
        public override PingResult Ping()
        {
            var result = new PingResult { State = PingEnum.Disconnected };

            var status = coinbaseClient.Ping();
            if (status != null && status.Status == IPStatus.Success)
            {
                result.State = coinbaseClient.IsConnected ? PingEnum.Connected : PingEnum.Disconnected;
                result.PingTime = TimeSpan.FromMilliseconds(status.RoundtripTime);
            }

            return result;
        }

        /// <summary>
        /// Subscribe types other than these three fall through the switch and make no call.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    coinbaseClient.SubscribeQuotes(parameters.SymbolId, parameters.CancellationToken);
                    break;
                case SubscribeQuoteType.Level2:
                    coinbaseClient.SubscribeDOM(parameters.SymbolId, parameters.CancellationToken);
                    break;
                case SubscribeQuoteType.Last:
                    coinbaseClient.SubscribeLast(parameters.SymbolId, parameters.CancellationToken);
                    break;
            }
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    coinbaseClient.UnSubscribeQuotes(parameters.SymbolId, parameters.CancellationToken);
                    break;
                case SubscribeQuoteType.Level2:
                    coinbaseClient.UnSubscribeDOM(parameters.SymbolId, parameters.CancellationToken);
                    break;
                case SubscribeQuoteType.Last:
                    coinbaseClient.UnSubscribeLast(parameters.SymbolId, parameters.CancellationToken);
                    break;
            }
        }

        /// <summary>
        /// Dispatches on the aggregation type: tick aggregation pages trades, time aggregation
        /// pages candles, and any other aggregation gets an empty list.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // Collect Whole Tick History

            var history = new List<IHistoryItem>();

            var aggregation = requestParameters.Aggregation;

            if (aggregation is HistoryAggregationTick)
            {
                bool listSucceed = true;
                // Cursor passed to GetTrades on each page; after each page it moves to the TradeId
                // of that page's last trade.
                long lastTradeId = int.MaxValue;
                while (listSucceed)
                {
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                        return history;

                    // Reset so that an empty page ends the loop, since its continue reaches the
                    // while test with this still false.
                    listSucceed = false;

                    // Requests pages of at most 100 trades; the last element of each page is then
                    // used as its oldest.
                    var ticks = coinbaseClient.GetTrades(requestParameters.SymbolId, requestParameters.CancellationToken, out var response, int.MaxValue, lastTradeId, 100);

                    // A 429 response waits one second and retries the same page without moving the
                    // cursor.
                    if (response != null && response.StatusCode == (int)HttpStatusCode.TooManyRequests)
                    {
                        Thread.Sleep(1000); // Wait if trotlled
                        listSucceed = true;
                        continue;
                    }

                    if (ticks == null || ticks.Count <= 0)
                        continue;

                    foreach (var item in ticks)
                    {
                        var oldItem = ToHistoryItem(item);
                        // Trades later than ToTime are skipped. The first trade earlier than
                        // FromTime stops the scan of this page, because the code reads pages as
                        // newest-first.
                        if (oldItem.TicksLeft > requestParameters.ToTime.Ticks)
                            continue;

                        if (oldItem.TicksLeft < requestParameters.FromTime.Ticks)
                            break;

                        history.Add(oldItem);
                    }

                    var firstItem = ticks.Last();

                    // Paging continues only while the oldest trade is still after FromTime and the
                    // cursor would move. An unchanged TradeId would fetch the same page again, so
                    // it ends the loop.
                    listSucceed = firstItem.Time.Ticks - 1 > requestParameters.FromTime.Ticks && lastTradeId != firstItem.TradeId;

                    if (listSucceed)
                        lastTradeId = firstItem.TradeId;
                }

                // Recalculate Ticks
                long temp = long.MaxValue;
                // Walks from the oldest item at the end toward the newest and forces each
                // TicksLeft to be strictly greater than its older neighbour. For example, three
                // trades at 500, 500 and 501 become 500, 501 and 502.
                for (int i = history.Count - 1; i >=0 ; i--)
                {
                    if (temp != long.MaxValue && temp >= history[i].TicksLeft)
                        history[i].TicksLeft = temp + 1;

                    temp = history[i].TicksLeft;
                }

                // Reversed so the result runs oldest-first.
                history.Reverse();

                return history;
            }

            // Collect From Candles
            if (aggregation is HistoryAggregationTime aggregationTime)
            {
                var endTime = requestParameters.ToTime;
                // Period length in seconds; for one-minute bars it is 60.
                var granularity = aggregationTime.Period.Ticks / TimeSpan.TicksPerSecond;
                // Seconds covered by 300 candles per request: 60 * 300 = 18000 seconds, five hours
                // of one-minute bars.
                var maxItems = granularity * 300;
                bool isCandleSucceed = true;
                while (isCandleSucceed)
                {

                    if (requestParameters.CancellationToken.IsCancellationRequested)
                        return history;

                    // The window start is clamped to FromTime so no candle before the requested
                    // range is fetched.
                    var start = endTime.AddSeconds(-maxItems);
                    if (start < requestParameters.FromTime)
                        start = requestParameters.FromTime;

                    // For one-minute bars the start is moved back to a whole minute, so 10:15:42
                    // becomes 10:15:00.
                    if (aggregationTime.Period == Period.MIN1)
                        start = start.AddSeconds(-start.Second);

                    var candles = coinbaseClient.GetCandles(requestParameters.SymbolId, start, endTime, granularity, requestParameters.CancellationToken, out var response);

                    // On throttling, waits one second and retries the same window unchanged.
                    if (response != null && response.StatusCode == (int)HttpStatusCode.TooManyRequests)
                    {
                        Thread.Sleep(1000); // Wait if trotlled
                        isCandleSucceed = true;
                        continue;
                    }

                    // Remembers the window end so that a window which makes no progress can stop
                    // the loop.
                    var lastTime = endTime;

                    // With candles, the next window ends one period before the last candle
                    // appended, which is read as the oldest of the batch. With no candles, the
                    // next window ends where this one started, which skips the empty span.
                    if (candles != null && candles.Count > 0)
                    {
                        foreach (var candle in candles)
                            history.Add(ToHistoryItem(candle));

                        endTime = new DateTime(history.Last().TicksLeft - aggregationTime.Period.Ticks);
                    }
                    else
                        endTime = start;

                    // Stops once the window end reaches FromTime or does not move.
                    isCandleSucceed = endTime.Ticks > requestParameters.FromTime.Ticks && lastTime != endTime;
                }

                // When ToTime lies within one period of the current UTC time, the newest stretch
                // is built separately from finer data.
                if (requestParameters.ToTime.AddTicks(aggregationTime.Period.Ticks) >= Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    // The gap starts one period after the first list entry, which is read as the
                    // newest candle. With no candles, the whole range from FromTime is filled.
                    DateTime lastTime = history.Count > 0 
                        ? new DateTime(history.First().TicksLeft + aggregationTime.Period.Ticks) 
                        : requestParameters.FromTime;
                    if (lastTime.Ticks < requestParameters.ToTime.Ticks)
                    {
                        var todayItems = LoadDayToday(requestParameters, lastTime);
                        // Inserted at the front; the sort below puts everything in time order.
                        if (todayItems != null)
                            history.InsertRange(0, todayItems);
                    }
                }

                // Sorts ascending by TicksLeft, so the result runs oldest-first whatever order the
                // pages and the filled gap arrived in.
                if (history.Count > 1)
                    history.Sort((x, y) => x.TicksLeft.CompareTo(y.TicksLeft));

                return history;
            }

            return new List<IHistoryItem>();
        }

        /// <summary>
        /// Returns null when the gap is empty, the aggregation is not time based, or the finer load
        /// finds nothing.
        /// </summary>
        private IList<IHistoryItem> LoadDayToday(HistoryRequestParameters requestParameters, DateTime fromTime)
        {
            if (fromTime >= requestParameters.ToTime)
                return null;

            if (!(requestParameters.Aggregation is HistoryAggregationTime aggregation))
                return null;

            // A copy of the caller's request with only FromTime moved to the start of the gap.
            var request = new HistoryRequestParameters(requestParameters) { FromTime = fromTime };

            // Minute periods are rebuilt from a TICK1 period, base periods that compare at most
            // Day from one-minute bars, and longer ones from daily bars.
            if (aggregation.Period.BasePeriod == BasePeriod.Minute)
                request.Aggregation = new HistoryAggregationTime(Period.TICK1, aggregation.HistoryType);
            else if (aggregation.Period.BasePeriod <= BasePeriod.Day)
                request.Aggregation = new HistoryAggregationTime(Period.MIN1, aggregation.HistoryType);
            else
                request.Aggregation = new HistoryAggregationTime(Period.DAY1, aggregation.HistoryType);

            // A recursive call to LoadHistory with the finer aggregation over the gap.
            var data = LoadHistory(request);

            if (data == null || data.Count == 0)
                return null;

            // The finer items are aggregated back to the caller's original aggregation.
            var history = Core.Instance.HistoryAggregations
                .CreateHistoryProcessor(requestParameters)
                .AggregateHistory(new HistoryHolder(data, request, 100));

            if (history != null)
            {
                // TicksRight is reset to 0 on every aggregated item.
                foreach (var item in history)
                    item.TicksRight = 0;
            }

            return history;
        }

        /// <summary>
        /// Built from the dictionary cached by Connect; before a successful Connect the list is
        /// empty.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            var result = new List<MessageSymbol>();

            foreach (var productItem in coinbaseProducts.Values)
                result.Add(ToMessageSymbol(productItem));

            return result;
        }

        /// <summary>
        /// Built from the asset dictionary cached by Connect, so it is empty until Connect
        /// succeeds.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var result = new List<MessageAsset>();

            foreach (var currency in coinbaseCurrencies.Values)
                result.Add(ToMessageSymbol(currency));

            return result;
        }

        /// <summary>
        /// Returns the base rules plus one rule named by msg_withoutTicks, set to false.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var rules = base.GetRules(token);

            rules.Add(new MessageRule()
            {
                Name = Resources.msg_withoutTicks,
                Value = false
            });

            return rules;
        }

        private void HandleTrade(ICoinbaseTrade trade)
        {
            // The trade side sets the aggressor flag through ToAggresor.
            Add(new Last(
                  trade.ProductId,
                  trade.Price,
                  trade.Size,
                  trade.Time)
            {
                AggressorFlag = ToAggresor(trade.Side)
            });
        }

        private void HandleQuote(ICoinbaseQuote ticker)
        {
            // Bid and ask sizes are passed as 0.
            Add(new Quote(
                ticker.ProductId,
                ticker.Bid,
                0,
                ticker.Ask,
                0,
                ticker.Time));
        }

        /// <summary>
        /// Always fills the 24-hour open, high, low and volume and the last price. With withVolume
        /// it also sets the last size, plus the best bid and ask when present.
        /// </summary>
        private void HandleTicker(ICoinbaseDayBar ticker, bool withVolume)
        {
            var item = new DayBar(ticker.ProductId, ticker.Time)
            {
                Open = ticker.Open24H,
                High = ticker.High24H,
                Low = ticker.Low24H,
                Volume = ticker.Volume24H,
                Last = ticker.Price
            };

            if (withVolume)
            {
                item.Last = ticker.Price;
                item.LastSize = ticker.LastSize;

                if (ticker.BestAsk.HasValue)
                    item.Ask = ticker.BestAsk.Value;

                if (ticker.BestBid.HasValue)
                    item.Bid = ticker.BestBid.Value;
            }

            Add(item);
        }

        /// <summary>
        /// Each change becomes its own Level2Quote stamped with local UTC time.
        /// </summary>
        private void HandleOrderbook(CoinbaseLevel2ChangeMessage book)
        {
            foreach (var change in book.Changes)
            {
                var type = change.Type.ToTerminal();
                // The level id comes from side, product and price, so a later change at the same
                // price refers to the same level.
                string levelId = Utils.GetLevel2Id(type, book.ProductId, change.Price);

                // A size for which IsNanOrDefault returns true marks the level as Closed.
                Add(new Level2Quote(
                    type,
                    book.ProductId,
                    levelId,
                    change.Price,
                    change.Size,
                    Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    Closed = change.Size.IsNanOrDefault()
                });
            }
        }

        private void HandleSnapshot(CoinbaseLevel2Snaphot book)
        {
            // Builds a full book message with one Level2Quote per price on each side, each stamped
            // with local UTC time.
            var item = new DOMQuote(book.ProductId, Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                Asks = book.Asks.Select(x => new Level2Quote(QuotePriceType.Ask, book.ProductId,
                    Utils.GetLevel2Id(QuotePriceType.Ask, book.ProductId, x.Price), x.Price, x.Size,
                    Core.Instance.TimeUtils.DateTimeUtcNow)).ToList(),
                Bids = book.Bids.Select(x => new Level2Quote(QuotePriceType.Bid, book.ProductId,
                    Utils.GetLevel2Id(QuotePriceType.Bid, book.ProductId,x.Price), x.Price, x.Size,
                    Core.Instance.TimeUtils.DateTimeUtcNow)).ToList()
            };
            Add(item);
        }

        private void HandleError(string text)
        {
            // Error text from the client is raised as a refused deal ticket.
            Add(MessageDealTicket.CreateRefuseDealTicket(text));
        }

        protected void Add(Message message)
        {
            MessageAdded?.Invoke(message);
        }

        private MessageAsset ToMessageSymbol(CoinbaseProduct product)
        {
            // MinimumChange is taken from the asset's MaxPrecition value.
            return new MessageAsset
            {
                Id = product.Id,
                MinimumChange = product.MaxPrecition,
                Name = product.Name
            };
        }

        private MessageSymbol ToMessageSymbol(CoinbaseProductDetails product)
        {
            // The symbol uses one variable tick built from QuoteIncrement, lot limits from the
            // base currency sizes, and the aggressor flag for delta, with realtime change, tick
            // and volume calculations turned off.
            var result = new MessageSymbol(product.Id)
            {
                Name = product.DisplayName,
                Description = product.BaseCurrency + Resources.msg_description_divider + product.QuoteCurrency,
                QuotingCurrencyAssetID = product.QuoteCurrency,
                SymbolType = SymbolType.Crypto,
                HistoryType = HistoryType.Last,
                ProductAssetId = product.BaseCurrency,
                MaxLot = product.BaseMaxSize,
                MinLot = product.BaseMinSize,
                LotStep = product.BaseIncrement,
                DeltaCalculationType = DeltaCalculationType.AggressorFlag,
                VariableTickList = new List<VariableTick>()
                {
                    new VariableTick(product.QuoteIncrement, 1)
                },
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false
            };
            return result;
        }

        private IHistoryItem ToHistoryItem(CoinbaseCandle candle)
        {
            var item = new HistoryItemBar
            {
                Close = candle.Close,
                High = candle.High,
                Low = candle.Low,
                Open = candle.Open,
                Volume = candle.Volume,
            };

            // Candle time is read as Unix seconds, so 60 becomes one minute after the epoch,
            // expressed in .NET ticks.
            item.TicksLeft = DateTimeOffset.FromUnixTimeSeconds(candle.Time).Ticks;
            return item;
        }

        private static IHistoryItem ToHistoryItem(CoinbaseTrade trade)
        {
            var item = new HistoryItemLast
            {
                Price = trade.Price,
                Volume = trade.Size,
            };

            item.TicksLeft = trade.Time.Ticks;
            item.AggressorFlag = ToAggresor(trade.Side);

            return item;
        }

        /// <summary>
        /// Any other side string, null included, yields NotSet.
        /// </summary>
        private static AggressorFlag ToAggresor(string side)
        {
            switch (side)
            {
                case "sell":
                    return AggressorFlag.Buy;

                case "buy":
                    return AggressorFlag.Sell;

                default:
                    return AggressorFlag.NotSet;
            }
        }
    }
}
