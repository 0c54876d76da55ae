/*
 * Adapts a Deribit API client to the trading platform's market data vendor model. Connect loads
 * currencies and instruments once into dictionaries, and the query methods (symbols, assets,
 * futures, option series, strikes, search) answer from those dictionaries without further
 * requests. Options are grouped under an underlier instrument. When no listed instrument fits, a
 * synthetic future is built from the option's name so the option still gets an underlier and a
 * series. Live data arrives through handlers registered in the constructor, each turning a client
 * callback into a platform message sent with SendMessage, while subscriptions and history requests
 * are passed to the client.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using DeribitVendor.API.Models;

namespace DeribitVendor
{
    partial class DeribitMarketDataVendor : DeribitBaseVendor
    {
        #region Private fields
        /// <summary>
        /// The client is passed in, not created here; every network call and callback goes through
        /// it.
        /// </summary>
        private readonly DeribitApiClient client;
        /// <summary>
        /// Keyed by currency code. Connect replaces it, then may add entries for the base
        /// currencies of USDC-based instruments.
        /// </summary>
        protected Dictionary<string, DeribitCurrency> currencies;
        /// <summary>
        /// Keyed by instrument Id. It holds the instruments from the first list fetched per
        /// currency in Connect, synthetic underliers included, but not the instruments attached as
        /// strikes.
        /// </summary>
        protected Dictionary<string, DeribitInstrument> instruments;
        /// <summary>
        /// Keyed by underlier Id; each entry collects the strikes attached to that underlier in
        /// Connect.
        /// </summary>
        protected Dictionary<string, DeribitOptionSerie> optionSeries;
        /// <summary>
        /// Keyed by instrument Id. It holds option symbols for strikes and plain symbols for the
        /// other instruments, and lookups, search and the ticker and index handlers check against
        /// it.
        /// </summary>
        protected Dictionary<string, MessageSymbol> symbols;
        #endregion

        /// <summary>
        /// Handlers are registered at construction, before any connection, and Disconnect removes
        /// the same six. The dictionaries start empty, so queries made before Connect return
        /// nothing rather than failing.
        /// </summary>
        public DeribitMarketDataVendor(DeribitApiClient client)
        {
            this.client = client;
            this.client.AddHandler(OnTrade);
            this.client.AddHandler(OnQuote);
            this.client.AddHandler(OnOrderBook);
            this.client.AddHandler(OnTicker);
            this.client.AddHandler(OnIndexPrice);
            this.client.AddHandler(OnError);

            this.currencies = new Dictionary<string, DeribitCurrency>();
            this.instruments = new Dictionary<string, DeribitInstrument>();
            this.symbols = new Dictionary<string, MessageSymbol>();
            this.optionSeries = new Dictionary<string, DeribitOptionSerie>();
        }

        /// <summary>
        /// Appends two rules to the base rule list, one set to false and one to 16, and returns
        /// that same list.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            IList<MessageRule> rules = base.GetRules(token);

            rules.Add(new MessageRule
            {
                Name = a.j.낒날(),
                Value = false
            });
            rules.Add(new MessageRule
            {
                Name = a.j.낒남(),
                Value = 16
            });

            return rules;
        }

        /// <summary>
        /// Runs the whole instrument load synchronously, checking the token between network steps
        /// and returning a cancelled result as soon as it is set. Any client error ends the connect
        /// with a failure, leaving the dictionaries filled only up to that point.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            CancellationToken cancellationToken = connectRequestParameters.CancellationToken;
            if (cancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(a.j.냻());
            }

            DeribitError error;
            if (!this.client.Connect(cancellationToken, out error))
            {
                return ConnectionResult.CreateFail(error?.Message ?? a.j.낒낺(), null);
            }

            if (cancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(a.j.냻());
            }

            IList<DeribitCurrency> enumerable = this.client.GetCurrencies(cancellationToken, out error);
            if (error != null)
            {
                return ConnectionResult.CreateFail(a.j.낒낚(), null);
            }

            // ToDictionary throws if two currencies share a code.
            this.currencies = enumerable.ToDictionary((DeribitCurrency currency) => currency.Currency, (DeribitCurrency currency) => currency);

            if (cancellationToken.IsCancellationRequested)
            {
                return ConnectionResult.CreateCancelled(a.j.냻());
            }

            // Collects every instrument from the first list of each currency; at the end it
            // becomes the instruments dictionary.
            List<DeribitInstrument> list = new List<DeribitInstrument>();
            foreach (DeribitCurrency item in enumerable)
            {
                // The first request per currency gives the instruments that can act as underliers.
                // The second, made with a different kind argument, gives the instruments attached
                // to them as strikes below.
                IList<DeribitInstrument> allContracts = this.client.GetInstruments(cancellationToken, item.Currency, a.j.낒냸(), false, out error);
                if (error != null)
                {
                    return ConnectionResult.CreateFail(error?.Message ?? a.j.낒낸(), null);
                }

                if (cancellationToken.IsCancellationRequested)
                {
                    return ConnectionResult.CreateCancelled(a.j.냻());
                }

                IList<DeribitInstrument> futures = this.client.GetInstruments(cancellationToken, item.Currency, a.j.낒낦(), false, out error);
                if (error != null)
                {
                    return ConnectionResult.CreateFail(error?.Message ?? a.j.낒낽(), null);
                }

                if (cancellationToken.IsCancellationRequested)
                {
                    return ConnectionResult.CreateCancelled(a.j.냻());
                }

                foreach (DeribitInstrument future in futures)
                {
                    // An underlier matches when its name appears inside the strike's name,
                    // ignoring case; the first match in list order wins.
                    DeribitInstrument underlier = allContracts.FirstOrDefault((DeribitInstrument contract) => future.Name.Contains(contract.Name, StringComparison.InvariantCultureIgnoreCase));
                    if (underlier == null)
                    {
                        // The first listed contract, when there is one, supplies contract size,
                        // minimum trade amount and tick size for the synthetic underlier.
                        DeribitInstrument value = ((allContracts.Count > 0) ? allContracts[0] : null);
                        underlier = this.CreateSyntheticUnderlier(future, value);
                        if (underlier != null)
                        {
                            // Adding the synthetic underlier to the list lets later strikes of the
                            // same expiry match it by name instead of building another. It also
                            // puts the synthetic underlier into instruments and symbols below.
                            allContracts.Add(underlier);
                        }
                    }

                    if (underlier != null)
                    {
                        // A series is created once per underlier, dated by the underlier's
                        // expiration day; each later strike is only appended to it.
                        if (!this.optionSeries.ContainsKey(underlier.Id))
                        {
                            this.optionSeries[underlier.Id] = new DeribitOptionSerie(DateTimeOffset.FromUnixTimeMilliseconds(underlier.ExpirationTimestamp).Date);
                        }

                        this.optionSeries[underlier.Id].AddStrike(future);

                        // The strike's symbol carries the underlier Id, which GetOptionSeries and
                        // GetStrikes use as their lookup key.
                        this.symbols[future.Id] = this.CreateOptionSymbol(underlier.Id, future);
                    }
                }

                // Runs after the strike loop so that synthetic underliers added there get symbols
                // too.
                foreach (DeribitInstrument item2 in allContracts)
                {
                    this.symbols[item2.Id] = this.CreateSymbol(item2);

                    // The base currency of a USDC-based instrument may be missing from the fetched
                    // currencies. It is added once, with its precision taken from the tick size of
                    // the first such instrument met.
                    if (item2.IsUSDCBased && !this.currencies.ContainsKey(item2.BaseCurrency))
                    {
                        this.currencies[item2.BaseCurrency] = new DeribitCurrency
                        {
                            Currency = item2.BaseCurrency,
                            FeePrecition = CoreMath.GetValuePrecision(item2.TickSize),
                            CurrencyLong = item2.BaseCurrency
                        };
                    }

                    list.Add(item2);
                }
            }

            // ToDictionary throws on duplicate Ids, which would surface as an exception from
            // Connect rather than as a failed result.
            this.instruments = list.ToDictionary((DeribitInstrument instrument) => instrument.Id, (DeribitInstrument instrument) => instrument);

            return ConnectionResult.CreateSuccess(a.j.냻(), null);
        }

        /// <summary>
        /// Unregisters the constructor's handlers before disconnecting, so no further messages are
        /// sent. The client object itself is kept in the field.
        /// </summary>
        public override void Disconnect()
        {
            if (this.client != null)
            {
                this.client.RemoveHandler(OnTrade);
                this.client.RemoveHandler(OnQuote);
                this.client.RemoveHandler(OnOrderBook);
                this.client.RemoveHandler(OnTicker);
                this.client.RemoveHandler(OnIndexPrice);
                this.client.RemoveHandler(OnError);
                this.client?.Disconnect();
            }

            base.Disconnect();
        }

        /// <summary>
        /// Reports Error unless the client says it is connected; in that case the client's ping
        /// time is passed on with OK.
        /// </summary>
        public override PingResult Ping()
        {
            PingResult pingResult = new PingResult
            {
                State = PingEnum.Error
            };
            if (this.client.IsConnected)
            {
                pingResult.PingTime = this.client.PingTime;
                pingResult.State = PingEnum.OK;
            }

            return pingResult;
        }

        /// <summary>
        /// Builds fresh symbols from the instruments dictionary. Strikes are not in that
        /// dictionary, so they are absent, and every entry gets the plain type from CreateSymbol.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            List<MessageSymbol> list = new List<MessageSymbol>();
            foreach (var (_, instrument2) in instruments)
            {
                list.Add(CreateSymbol(instrument2));
            }

            return list;
        }

        public override bool AllowNonFixedList => true;

        /// <summary>
        /// Returns one asset per known currency plus one extra asset with a minimum change of 0.01.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            List<MessageAsset> list = new List<MessageAsset>();
            foreach (DeribitCurrency currency in currencies.Values)
            {
                list.Add(CreateAsset(currency));
            }

            list.Add(new MessageAsset
            {
                Id = a.j.냲(),
                MinimumChange = 0.01,
                Name = a.j.냲()
            });

            return list;
        }

        /// <summary>
        /// Only instruments whose base currency equals the requested root and whose symbol type is
        /// Future qualify. Instruments that CreateSymbol types as CFD are left out even if their
        /// kind is future.
        /// </summary>
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            List<MessageSymbolInfo> list = new List<MessageSymbolInfo>();
            foreach (DeribitInstrument value4 in instruments.Values)
            {
                if (!(value4.BaseCurrency != requestParameters.Root) && CreateSymbol(value4) is MessageSymbolInfo item && item.SymbolType == SymbolType.Future)
                {
                    list.Add(item);
                }
            }

            return list;
        }

        /// <summary>
        /// Each underlier has at most one series, so the result holds zero or one entry. The Id is
        /// built the same way as OptionSerieId in CreateOptionSymbol.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            List<MessageOptionSerie> list = new List<MessageOptionSerie>();
            if (!this.optionSeries.TryGetValue(requestParameters.UnderlierId, out var value))
            {
                return list;
            }

            list.Add(new MessageOptionSerie
            {
                Id = $"{requestParameters.UnderlierId}{a.j.낒냵()}{value.ExpirationTime.Date}",
                UnderlierId = requestParameters.UnderlierId,
                ExpirationDate = value.ExpirationTime
            });

            return list;
        }

        /// <summary>
        /// Looks each strike up in symbols by its Name and skips any strike not found there; an
        /// unknown underlier gives an empty list.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            List<MessageSymbolInfo> list = new List<MessageSymbolInfo>();
            if (!this.optionSeries.TryGetValue(requestParameters.UnderlierId, out var value))
            {
                return list;
            }

            foreach (DeribitInstrument strike in value.Strikes)
            {
                if (this.symbols.ContainsKey(strike.Name))
                {
                    list.Add((MessageSymbolInfo)this.symbols[strike.Name]);
                }
            }

            return list;
        }

        /// <summary>
        /// Matches the filter as a case-insensitive substring of the symbol name; only when nothing
        /// matches does it defer to the base implementation.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            IEnumerable<MessageSymbol> enumerable = this.symbols.Values.Where((MessageSymbol symbol) => ((MessageSymbolInfo)symbol).Name.Contains(requestParameters.FilterName, StringComparison.InvariantCultureIgnoreCase));
            if (enumerable != null && enumerable.Count() > 0)
            {
                return enumerable.Cast<MessageSymbolInfo>().ToList();
            }

            return base.SearchSymbols(requestParameters);
        }

        /// <summary>
        /// Serves symbols from the map built in Connect and defers to the base implementation for
        /// unknown Ids.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            if (this.symbols.ContainsKey(requestParameters.SymbolId))
            {
                return this.symbols[requestParameters.SymbolId];
            }

            return base.GetNonFixedSymbol(requestParameters);
        }

        /// <summary>
        /// Synthetic underliers get no quote or order book subscription; for trades they are
        /// subscribed through one strike of their series. An Id missing from instruments, such as a
        /// strike's, counts as not synthetic.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            bool isSynthetic = this.instruments.TryGetValue(parameters.SymbolId, out var value) && value.IsSynthetic;
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    if (!isSynthetic)
                    {
                        this.client.SubscribeQuotes(parameters.SymbolId, parameters.CancellationToken);
                    }

                    break;
                case SubscribeQuoteType.Level2:
                    if (!isSynthetic)
                    {
                        // A DOMQuote carrying only the symbol and the current time is sent before
                        // the subscription, ahead of any level updates from the stream.
                        base.SendMessage(new DOMQuote(parameters.SymbolId, Core.Instance.TimeUtils.DateTimeUtcNow));
                        this.client.SubscribeOrderBook(parameters.SymbolId, parameters.CancellationToken);
                    }

                    break;
                case SubscribeQuoteType.Last:
                    if (isSynthetic)
                    {
                        // Without a series for the synthetic symbol, nothing is subscribed.
                        if (this.optionSeries.TryGetValue(parameters.SymbolId, out var value2))
                        {
                            this.client.SubscribeLast(parameters.SymbolId, value2.StrikeForSynthetic.Id, parameters.CancellationToken);
                        }
                    }
                    else
                    {
                        this.client.SubscribeLast(parameters.SymbolId, parameters.CancellationToken);
                    }

                    break;
            }
        }

        /// <summary>
        /// Mirrors SubscribeSymbol case by case, so a synthetic symbol's trade stream is released
        /// through the same strike Id it was subscribed with.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            bool isSynthetic = this.instruments.TryGetValue(parameters.SymbolId, out var value) && value.IsSynthetic;
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    if (!isSynthetic)
                    {
                        this.client.UnsubscribeQuotes(parameters.SymbolId, parameters.CancellationToken);
                    }

                    break;
                case SubscribeQuoteType.Level2:
                    if (!isSynthetic)
                    {
                        this.client.UnsubscribeOrderBook(parameters.SymbolId, parameters.CancellationToken);
                    }

                    break;
                case SubscribeQuoteType.Last:
                    if (isSynthetic)
                    {
                        if (this.optionSeries.TryGetValue(parameters.SymbolId, out var value2))
                        {
                            this.client.UnsubscribeLast(parameters.SymbolId, value2.StrikeForSynthetic.Id, parameters.CancellationToken);
                        }
                    }
                    else
                    {
                        this.client.UnsubscribeLast(parameters.SymbolId, parameters.CancellationToken);
                    }

                    break;
            }
        }

        /// <summary>
        /// Synthetic underliers have no history and return an empty list. Tick requests page trades
        /// forward in time, while time-based requests page bars backward from ToTime. An error
        /// sends a refuse message, and the items gathered so far are still returned.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            List<IHistoryItem> list = new List<IHistoryItem>();
            // The last tick value emitted, used to keep tick timestamps strictly increasing.
            long lastTicks = 0L;
            if (this.instruments.TryGetValue(requestParameters.SymbolId, out var value) && value.IsSynthetic)
            {
                return list;
            }

            DeribitError error;
            switch (requestParameters.Aggregation)
            {
                case HistoryAggregationTick _:
                    {
                        DateTime dateTime2 = requestParameters.FromTime;
                        long currentEndMs = new DateTimeOffset(requestParameters.ToTime).ToUnixTimeMilliseconds();
                        // Holds the trade Ids already handled across all pages, so the overlap at
                        // page boundaries is not emitted twice.
                        var seenTradeIds = new HashSet<string>();
                        bool hasMore = true;
                        while (hasMore)
                        {
                            long currentStartMs = new DateTimeOffset(dateTime2).ToUnixTimeMilliseconds();
                            // Requests up to 1000 trades in ascending order, from the current
                            // start up to ToTime.
                            DeribitTradesResult historyResult = this.client.GetTradesHistory(requestParameters.SymbolId, currentStartMs, currentEndMs, 1000, true, DeribitSorting.Asc, requestParameters.CancellationToken, out error);
                            if (error != null)
                            {
                                base.SendMessage(MessageDealTicket.CreateRefuseDealTicket(a.j.낒냚() + error.Message));
                                // This break leaves only the while loop; the trades already
                                // collected are still returned.
                                break;
                            }

                            if (historyResult.Trades.Length == 0)
                            {
                                break;
                            }

                            DeribitTrade[] trades = historyResult.Trades;
                            int added = 0;
                            foreach (DeribitTrade trade in trades)
                            {
                                // Trades on the starting millisecond may already have come with
                                // the previous page.
                                if (!seenTradeIds.Add(trade.TradeId))
                                {
                                    continue;
                                }

                                added++;
                                long tradeTicks = DateTimeOffset.FromUnixTimeMilliseconds(trade.Timestamp).Ticks;
                                // A trade exactly at FromTime is excluded, while one exactly at
                                // ToTime is kept.
                                if (requestParameters.FromTime.Ticks >= tradeTicks || requestParameters.ToTime.Ticks < tradeTicks)
                                {
                                    continue;
                                }

                                // Equal or earlier timestamps are moved forward one tick at a
                                // time: three trades at tick T come out as T, T+1 and T+2.
                                if (tradeTicks <= lastTicks)
                                {
                                    tradeTicks = lastTicks + 1;
                                }

                                list.Add(new HistoryItemLast
                                {
                                    Price = (double)trade.Price,
                                    TicksLeft = tradeTicks,
                                    Volume = (double)trade.Amount,
                                    AggressorFlag = DeribitConverter.ToAggressorFlag(trade.Direction)
                                });
                                lastTicks = tradeTicks;
                            }

                            hasMore = historyResult.HasMore;
                            // The next page starts at the last trade's millisecond, so the trades of
                            // that millisecond left for the next page come too; a page with nothing
                            // new moves past its millisecond.
                            if (hasMore)
                            {
                                // Example: a full page whose last trade is at ms 5000 makes the
                                // next request start at 5000. If that next page holds only trades
                                // already seen, added is 0 and the start moves to 5001, so the
                                // same request cannot repeat forever.
                                dateTime2 = DateTimeOffset.FromUnixTimeMilliseconds(trades[trades.Length - 1].Timestamp + (added == 0 ? 1 : 0)).UtcDateTime;
                            }

                            // Stops once the start passes ToTime, even if the server still reports
                            // more.
                            if (dateTime2 > requestParameters.ToTime)
                            {
                                break;
                            }
                        }

                        break;
                    }

                default:
                    if (!(requestParameters.Aggregation is HistoryAggregationTime historyAggregationTime))
                    {
                        break;
                    }

                    // For periods of a day or longer, the request start is moved back one period;
                    // bars before FromTime are still filtered out below.
                    DateTime dateTime = ((historyAggregationTime.Period.BasePeriod >= BasePeriod.Day) ? requestParameters.FromTime.AddTicks(-historyAggregationTime.Period.Ticks) : requestParameters.FromTime);
                    long startTimestamp = new DateTimeOffset(dateTime).ToUnixTimeMilliseconds();
                    string resolution = DeribitConverter.ToResolution(historyAggregationTime.Period);
                    // Pages run backward: each request keeps the same start but ends at pageEnd,
                    // which moves earlier after every page that yields bars.
                    DateTime pageEnd = requestParameters.ToTime;
                    bool hasMorePages = true;
                    while (hasMorePages)
                    {
                        hasMorePages = false;
                        List<IHistoryItem> pageBars = new List<IHistoryItem>();
                        long endTimestamp = new DateTimeOffset(pageEnd).ToUnixTimeMilliseconds();
                        DeribitChartResult chartPage = this.client.GetChartData(requestParameters.SymbolId, resolution, startTimestamp, endTimestamp, requestParameters.CancellationToken, out error);
                        if (error != null)
                        {
                            base.SendMessage(MessageDealTicket.CreateRefuseDealTicket(a.j.낒냇() + error.Message));
                            return list;
                        }

                        // A null page or one with no data ends the loop with what has been
                        // collected.
                        if (chartPage == null || chartPage.NoData)
                        {
                            break;
                        }

                        if (chartPage.IsSuccess)
                        {
                            for (int i = 0; i < chartPage.Count; i++)
                            {
                                long barTicks = DateTimeOffset.FromUnixTimeMilliseconds(chartPage.Ticks[i]).Ticks;
                                // Both ends of the requested range are inclusive for bars, unlike
                                // the tick branch.
                                if (requestParameters.FromTime.Ticks <= barTicks && requestParameters.ToTime.Ticks >= barTicks)
                                {
                                    pageBars.Add(new HistoryItemBar
                                    {
                                        Open = (double)chartPage.Open[i],
                                        High = (double)chartPage.High[i],
                                        Low = (double)chartPage.Low[i],
                                        Close = (double)chartPage.Close[i],
                                        TicksLeft = barTicks,
                                        Volume = (double)chartPage.Cost[i]
                                    });
                                }
                            }
                        }

                        if (pageBars.Count > 0)
                        {
                            // The page's first bar is taken as its earliest, and the next page
                            // ends one period before it. Example with hourly bars from 00:00 to
                            // 10:00: a page yielding 06:00 to 10:00 sets pageEnd to 05:00.
                            // Inserting each page at index 0 places earlier pages in front.
                            pageEnd = new DateTime(pageBars[0].TicksLeft - historyAggregationTime.Period.Ticks, DateTimeKind.Utc);
                            list.InsertRange(0, pageBars);
                            hasMorePages = true;
                        }

                        // Stops once pageEnd reaches FromTime. A page with no bars in range also
                        // ends the loop, because hasMorePages stays false.
                        if (requestParameters.FromTime >= pageEnd)
                        {
                            break;
                        }
                    }

                    break;
            }

            return list;
        }

        #region Private methods

        /// <summary>
        /// Converts each streamed trade to a Last with its trade Id and aggressor side; the time
        /// comes from the Unix milliseconds at offset zero.
        /// </summary>
        private void OnTrade(DeribitTrade trade)
        {
            var last = new Last(trade.InstrumentName, (double)trade.Price, (double)trade.Amount, DateTimeOffset.FromUnixTimeMilliseconds(trade.Timestamp).DateTime)
            {
                TradeId = trade.TradeId,
                AggressorFlag = DeribitConverter.ToAggressorFlag(trade.Direction)
            };
            base.SendMessage(last);
        }

        /// <summary>
        /// Turns each bid/ask update into a single Quote.
        /// </summary>
        private void OnQuote(DeribitQuote quoteMessage)
        {
            var quote = new Quote(quoteMessage.InstrumentName, (double)quoteMessage.BidPrice, (double)quoteMessage.BidSize, (double)quoteMessage.AskPrice, (double)quoteMessage.AskSize, DateTimeOffset.FromUnixTimeMilliseconds(quoteMessage.Timestamp).DateTime);
            base.SendMessage(quote);
        }

        /// <summary>
        /// Sends one Level2Quote per ask level, then one per bid level, from the same update.
        /// </summary>
        private void OnOrderBook(DeribitOrderBook orderBook)
        {
            foreach (DeribitOrderBookItem cur in orderBook.Asks)
            {
                base.SendMessage(CreateLevel2Quote(orderBook, cur, QuotePriceType.Ask));
            }

            foreach (DeribitOrderBookItem cur2 in orderBook.Bids)
            {
                base.SendMessage(CreateLevel2Quote(orderBook, cur2, QuotePriceType.Bid));
            }
        }

        /// <summary>
        /// Builds one DayBar per ticker and sets each 24h statistic only when it is present, so
        /// absent values stay unset. Best bid, best ask and last price are copied only when
        /// pushBars is true.
        /// </summary>
        private void OnTicker(DeribitTicker ticker, bool pushBars)
        {
            DayBar dayBar = new DayBar(ticker.InstrumentName, DateTimeOffset.FromUnixTimeMilliseconds(ticker.Timestamp).DateTime)
            {
                OpenInterest = (double)ticker.OpenInterest
            };
            if (ticker.Stats.High24.HasValue)
            {
                dayBar.High = (double)ticker.Stats.High24.Value;
            }

            if (ticker.Stats.Low24.HasValue)
            {
                dayBar.Low = (double)ticker.Stats.Low24.Value;
            }

            if (ticker.Stats.Volume24.HasValue)
            {
                dayBar.Volume = (double)ticker.Stats.Volume24.Value;
            }

            if (ticker.Stats.PriceChange.HasValue)
            {
                dayBar.ChangePercentage = (double)ticker.Stats.PriceChange.Value;
            }

            if (pushBars)
            {
                if (ticker.BestAsk.HasValue)
                {
                    dayBar.Ask = (double)ticker.BestAsk.Value;
                }

                if (ticker.BestAskAmount.HasValue)
                {
                    dayBar.AskSize = (double)ticker.BestAskAmount.Value;
                }

                if (ticker.BestBid.HasValue)
                {
                    dayBar.Bid = (double)ticker.BestBid.Value;
                }

                if (ticker.BestBidAmount.HasValue)
                {
                    dayBar.BidSize = (double)ticker.BestBidAmount.Value;
                }

                if (ticker.LastPrice.HasValue)
                {
                    dayBar.Last = (double)ticker.LastPrice.Value;
                }
            }

            // Greeks and implied volatility are added only for symbols known as options; an
            // instrument missing from symbols gets none.
            if (ticker.Greeks != null && this.symbols.TryGetValue(ticker.InstrumentName, out var value) && value.SymbolType == SymbolType.Option)
            {
                if (ticker.Greeks.Delta.HasValue)
                {
                    dayBar.Delta = ticker.Greeks.Delta.Value;
                }

                if (ticker.Greeks.Gamma.HasValue)
                {
                    dayBar.Gamma = ticker.Greeks.Gamma.Value;
                }

                if (ticker.Greeks.Rho.HasValue)
                {
                    dayBar.Rho = ticker.Greeks.Rho.Value;
                }

                if (ticker.Greeks.Theta.HasValue)
                {
                    dayBar.Theta = ticker.Greeks.Theta.Value;
                }

                if (ticker.Greeks.Vega.HasValue)
                {
                    dayBar.Vega = ticker.Greeks.Vega.Value;
                }

                // DefaultIV is divided by 100, so 65 becomes 0.65.
                dayBar.IV = ticker.DefaultIV / 100.0;
            }

            base.SendMessage(dayBar);
        }

        /// <summary>
        /// Index prices are sent as a Last with volume 1.0, and only for symbol Ids present in
        /// symbols.
        /// </summary>
        private void OnIndexPrice(string symbolId, double price, DateTime time)
        {
            if (this.symbols.ContainsKey(symbolId))
            {
                base.SendMessage(new Last(symbolId, price, 1.0, time));
            }
        }

        /// <summary>
        /// Uses the error's message, or a fallback when the response carries no error object.
        /// </summary>
        private void OnError(DeribitErrorResponse response)
        {
            base.SendMessage(MessageDealTicket.CreateRefuseDealTicket(response.Error?.Message ?? a.j.낒낺()));
        }

        /// <summary>
        /// The minimum change is ten to the power of minus the precision, so a precision of 4 gives
        /// 0.0001.
        /// </summary>
        private MessageAsset CreateAsset(DeribitCurrency currency)
        {
            return CreateAsset(currency.Currency, currency.Currency, Math.Pow(10.0, 0.0 - (double)currency.FeePrecition), currency.CurrencyLong);
        }

        private MessageAsset CreateAsset(string id, string name, double minimumChange, string description = null)
        {
            return new MessageAsset
            {
                Id = id,
                Description = description,
                Name = name,
                MinimumChange = minimumChange
            };
        }

        /// <summary>
        /// Starts from the plain symbol, then overrides the type, strike, underlier, series Id and
        /// option type. The series Id uses the option's own expiration date.
        /// </summary>
        private MessageSymbol CreateOptionSymbol(string underlierId, DeribitInstrument option)
        {
            MessageSymbol symbol2 = CreateSymbol(option);
            symbol2.SymbolType = SymbolType.Option;
            symbol2.StrikePrice = (double)option.StrikePrice;
            symbol2.UnderlierId = underlierId;
            symbol2.OptionSerieId = $"{underlierId}{a.j.낒냵()}{symbol2.ExpirationDate.Date}";
            symbol2.OptionType = DeribitConverter.ToOptionType(option.OptionType);
            return symbol2;
        }

        /// <summary>
        /// Type precedence: a matching settlement period makes the symbol a CFD before kind is
        /// checked. Otherwise futures come next, then options, and anything else is Crypto.
        /// </summary>
        private MessageSymbol CreateSymbol(DeribitInstrument instrument)
        {
            SymbolType symbolType = SymbolType.Crypto;
            if (instrument.SettlementPeriod == a.j.낒넁())
            {
                symbolType = SymbolType.CFD;
            }
            else if (instrument.Kind == DeribitInstrumentKind.Future)
            {
                symbolType = SymbolType.Future;
            }
            else if (instrument.Kind == DeribitInstrumentKind.Option)
            {
                symbolType = SymbolType.Option;
            }

            double minTradeAmount = (double)instrument.MinTradeAmount;
            DateTime date = DateTimeOffset.FromUnixTimeMilliseconds(instrument.ExpirationTimestamp).Date;
            // A zero tick size falls back to 0.0001, so the tick list never holds zero.
            decimal d = ((instrument.TickSize != 0m) ? instrument.TickSize : 0.0001m);
            // Lot step, minimum lot and notional step all equal the instrument's minimum trade
            // amount, with a lot size of 1.
            MessageSymbol symbol2 = new MessageSymbol(instrument.Id)
            {
                Name = instrument.Name,
                SymbolType = symbolType,
                Description = instrument.BaseCurrency + a.j.낒넏() + instrument.QuoteCurrency,
                ExchangeId = a.j.낣(),
                ExpirationDate = date,
                ProductAssetId = instrument.BaseCurrency,
                QuotingCurrencyAssetID = instrument.QuoteCurrency,
                HistoryType = HistoryType.Both,
                VolumeType = SymbolVolumeType.Quantity,
                NettingType = NettingType.OneWay,
                QuotingType = SymbolQuotingType.Price,
                DeltaCalculationType = DeltaCalculationType.Simple,
                LotSize = 1.0,
                NotionalValueStep = minTradeAmount,
                LotStep = minTradeAmount,
                MinLot = minTradeAmount,
                VariableTickList = new List<VariableTick>
        {
            new VariableTick((double)d)
        },
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false,
                MaturityDate = date,
                LastTradingDate = DeribitConverter.SkipDays(date, new DayOfWeek[] { DayOfWeek.Saturday, DayOfWeek.Sunday }),
                AllowAbbreviatePriceByTickSize = true,
                SymbolAdditionalInfo = new List<AdditionalInfoItem>
        {
            new AdditionalInfoItem
            {
                // Sort indexes 100 to 130 fix the order of the maker commission, taker commission,
                // leverage and creation time rows.
                GroupInfo = a.j.낒냧(),
                Id = a.j.낒냪(),
                NameKey = a.j.낒냟(),
                ToolTipKey = a.j.낒넑(),
                DataType = ComparingType.String,
                Value = DeribitConverter.FormatCommission(instrument.MakerCommission),
                SortIndex = 100
            },
            new AdditionalInfoItem
            {
                GroupInfo = a.j.낒냧(),
                Id = a.j.낒낵(),
                NameKey = a.j.낒났(),
                ToolTipKey = a.j.낒낡(),
                DataType = ComparingType.String,
                Value = DeribitConverter.FormatCommission(instrument.TakerCommission),
                SortIndex = 110
            }
        }
            };
            // Only futures get options enabled, a linear contract type, a root of the base
            // currency and a leverage row.
            if (symbol2.SymbolType == SymbolType.Future)
            {
                symbol2.AvailableOptions = AvailableDerivatives.Options;
                symbol2.FutureContractType = FutureContractType.Linear;
                symbol2.Root = instrument.BaseCurrency;
                symbol2.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = a.j.낒냧(),
                    Id = a.j.낒낲(),
                    NameKey = a.j.낒낕(),
                    ToolTipKey = a.j.낒낢(),
                    DataType = ComparingType.Double,
                    Value = (double)instrument.Leverage,
                    SortIndex = 120
                });
            }

            // A zero creation timestamp adds no creation-time row.
            if (instrument.CreationTimestamp != 0L)
            {
                symbol2.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = a.j.낒냧(),
                    Id = a.j.낒낶(),
                    NameKey = a.j.낒낾(),
                    ToolTipKey = a.j.낒낓(),
                    DataType = ComparingType.DateTime,
                    Value = DateTimeOffset.FromUnixTimeMilliseconds(instrument.CreationTimestamp).DateTime,
                    SortIndex = 130
                });
            }

            return symbol2;
        }

        /// <summary>
        /// Builds a local future to act as underlier for an option whose listed underlier was not
        /// found. The second dash-separated part of the option name is parsed as a date, and a
        /// parse failure returns null so the caller skips the option. The name joins the first two
        /// parts, and without a template the sizes default to 1, 1 and a 0.01 tick.
        /// </summary>
        private DeribitInstrument CreateSyntheticUnderlier(DeribitInstrument option, DeribitInstrument template = null)
        {
            string[] array = option.Name.Split('-');
            if (!DateTime.TryParseExact(array[1], a.j.낒낻(), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal, out var result))
            {
                return null;
            }

            // The date is parsed as UTC, so adding 8 hours gives 08:00 UTC of that day; the same
            // value is also used as the creation time.
            long expirationTimestamp = new DateTimeOffset(result.AddHours(8.0)).ToUnixTimeMilliseconds();
            return new DeribitInstrument(true)
            {
                Name = array[0] + a.j.냠() + array[1],
                BaseCurrency = option.BaseCurrency,
                QuoteCurrency = option.QuoteCurrency,
                ContractSize = template?.ContractSize ?? decimal.One,
                MinTradeAmount = template?.MinTradeAmount ?? decimal.One,
                IsActive = true,
                Kind = DeribitInstrumentKind.Future,
                TickSize = template?.TickSize ?? 0.01m,
                ExpirationTimestamp = expirationTimestamp,
                CreationTimestamp = expirationTimestamp,
                OptionType = DeribitOptionType.None,
                SettlementPeriod = string.Empty
            };
        }

        /// <summary>
        /// The level Id combines instrument name, price and side, so updates at the same price on
        /// the same side share an Id. A Delete action marks that level closed.
        /// </summary>
        private Level2Quote CreateLevel2Quote(DeribitOrderBook orderBook, DeribitOrderBookItem item, QuotePriceType priceType)
        {
            string text = ((priceType == QuotePriceType.Ask) ? a.j.낒냝() : a.j.낒냐());
            return new Level2Quote(priceType, orderBook.InstrumentName, $"{orderBook.InstrumentName}{a.j.낒냵()}{item.Price}{a.j.낒냵()}{text}", (double)item.Price, (double)item.Size, DateTimeOffset.FromUnixTimeMilliseconds(orderBook.Timestamp).DateTime)
            {
                Closed = (item.Type == DeribitOrderBookAction.Delete)
            };
        }

        #endregion
    }
}
