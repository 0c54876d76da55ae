/*
 * Connects the platform's vendor model to a remote market-data client. Connect builds the client
 * from three settings values and hooks its message event. OnNewMessage then turns pushed quotes,
 * trades, book changes, daily price data and option greeks into platform messages. Subscription
 * calls keep a per-symbol counter, so the shared price-data feed opens on the first subscription
 * of any kind and closes on the last. Symbol lookup, futures and option methods all finish in
 * SetupSymbol, which records each symbol in a cache that trade filtering and book-size scaling
 * read. History is fetched on request, with tick data fetched in fixed-size pages.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using Extensions;
using Text;
using SelmeRen.API;
using SelmeRen.API.Models;
using SelmeRen.API.Models.Authentication;
using SelmeRen.API.Models.History;
using SelmeRen.API.Models.Lookup;
using SelmeRen.API.Models.MarketData;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace SelmeRenVendor {
    /// <summary>
    /// All dictionaries here live as long as the vendor instance. Connect replaces only the client,
    /// so caches, counters and book state from an earlier connection remain.
    /// </summary>
    public class SelmeRenVendor : Vendor {
        private const string VENDOR_NAME = "SelmeRen";
        private const string WMID_PARAMETER = "wmid";

        /// <summary>
        /// Created in Connect. Ping, the subscription methods and the lookup methods dereference it
        /// directly, so they depend on Connect having run. Only Disconnect checks it for null.
        /// </summary>
        private SelmeRenClient client;
        /// <summary>
        /// Counts active subscriptions of any type per symbol. A change from 0 to 1 opens the
        /// price-data feed (plus greeks for options), and a change from 1 to 0 closes it.
        /// </summary>
        private readonly IDictionary<string, int> subscriptionCounters = new Dictionary<string, int>();
        /// <summary>
        /// Holds resting book orders per symbol, keyed by order reference. A delete message carries
        /// only the reference, so the stored order is needed to rebuild a closed Level2Quote with
        /// its original side and price.
        /// </summary>
        private readonly IDictionary<string, IDictionary<string, SelmeRenBookOrder>> bookOrders = new Dictionary<string, IDictionary<string, SelmeRenBookOrder>>();
        /// <summary>
        /// Ticks of the last Last created per symbol. CreateLast moves any trade stamped at or
        /// before this value to one tick later, so emitted times strictly increase.
        /// </summary>
        private readonly IDictionary<string, long> lastTradeTicks = new Dictionary<string, long>();
        /// <summary>
        /// UTC time at which the Last subscription for a symbol was made. Trades stamped earlier
        /// are not pushed, and removing the entry on unsubscribe stops all Last output for that
        /// symbol.
        /// </summary>
        private readonly IDictionary<string, DateTime> lastSubscriptionTimes = new Dictionary<string, DateTime>();
        /// <summary>
        /// Volume summed from volume-incrementing trades since the previous Last was created for
        /// the symbol. CreateLast reads it and sets it back to zero.
        /// </summary>
        private readonly IDictionary<string, double> accumulatedVolumes = new Dictionary<string, double>();
        /// <summary>
        /// Built in the constructor from two StringTable entries. Its measurement fills PingTime in
        /// every Ping result.
        /// </summary>
        private readonly PingMeter pingMeter;

        /// <summary>
        /// Page size for historical trade requests. It is also the loop test in LoadHistory: a page
        /// holding exactly this many trades causes another request.
        /// </summary>
        private const int MAX_TRADES_PER_REQUEST = 50000;
        private const string EASTERN_TIME_ZONE_ID = "Eastern Standard Time";
        /// <summary>
        /// Symbols produced by SetupSymbol, keyed by symbol id. Trades for symbols missing here are
        /// dropped in OnNewMessage, and book sizes are divided by the cached LotSize.
        /// </summary>
        private readonly ConcurrentDictionary<string, MessageSymbol> symbolsCache = new ConcurrentDictionary<string, MessageSymbol>();
        /// <summary>
        /// Option chains per underlier. TryGetOptionChain fills this only after a fetch that
        /// returned items.
        /// </summary>
        private readonly IDictionary<string, SelmeRenOptionChainResult> optionChains = new Dictionary<string, SelmeRenOptionChainResult>();
        /// <summary>
        /// Option contracts per option symbol. They come from fetched chains and from single
        /// lookups in GetNonFixedSymbol, so either path can serve later symbol requests.
        /// </summary>
        private readonly IDictionary<string, SelmeRenOptionChainItem> optionItems = new Dictionary<string, SelmeRenOptionChainItem>();
        /// <summary>
        /// Filled in the static constructor. SearchSymbols compares the requested type count with
        /// this array's length to decide whether to filter by type.
        /// </summary>
        private static readonly SymbolType[] supportedSymbolTypes;
        private static readonly string[] defaultSymbols;

        public SelmeRenVendor() {
            pingMeter = new PingMeter(StringTable.낿(), StringTable.낒());
        }

        /// <summary>
        /// The checks run in a fixed order (network, user, password, third value), and each failure
        /// returns its own message before any client is created. A failed check therefore leaves
        /// the client field as it was.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters parameters) {
            if (!NetworkInterface.GetIsNetworkAvailable()) {
                return ConnectionResult.CreateFail(StringTable.낭(), null);
            }

            var connectionSettings = parameters.ConnectionSettings;
            var token = parameters.CancellationToken;

            // These three keys, one group plus three item names, must stay in step with the group
            // and items declared in GetVendorMetaData, because that is where the values are
            // entered.
            var username = connectionSettings.GetValue<string>(new[] { StringTable.넌(), LOGIN_PARAMETER_USER });
            var password = connectionSettings.GetValue<string>(new[] { StringTable.넌(), LOGIN_PARAMETER_PASSWORD });
            var wmid = connectionSettings.GetValue<string>(new[] { StringTable.넌(), StringTable.냶() });

            if (string.IsNullOrEmpty(username)) {
                return ConnectionResult.CreateFail(StringTable.냎(), null);
            }
            if (string.IsNullOrEmpty(password)) {
                return ConnectionResult.CreateFail(StringTable.낰(), null);
            }
            if (string.IsNullOrEmpty(wmid)) {
                return ConnectionResult.CreateFail(StringTable.낣(), null);
            }

            // A new client is made on each Connect. The handler is attached before client.Connect,
            // so messages raised during the login call already reach OnNewMessage.
            client = new SelmeRenClient();
            client.NewMessage += OnNewMessage;

            // The client signals failure with a non-empty string; null or empty means success,
            // which gets the generic success result.
            var error = client.Connect(new SelmeRenCredentials { Wmid = wmid, Username = username, Password = password }, token);
            if (!string.IsNullOrEmpty(error)) {
                return ConnectionResult.CreateFail(error, null);
            }

            return ConnectionResult.CreateSuccess(StringTable.냯(), null);
        }

        /// <summary>
        /// The state is Connected only when the client reports a connection and a non-default
        /// round-trip time. A connection that has not measured a round trip yet reads as
        /// Disconnected.
        /// </summary>
        public override PingResult Ping() {
            var roundTripTime = client.RoundTripTime;
            return new PingResult {
                State = client.Connected && roundTripTime != default ? PingEnum.Connected : PingEnum.Disconnected,
                RoundTripTime = roundTripTime,
                PingTime = pingMeter.MeasurePing()
            };
        }

        public override void Disconnect() {
            // The null-conditional covers a vendor that never got as far as creating a client, for
            // example when the first Connect failed validation.
            client?.Disconnect();
            base.Disconnect();
        }

        #region Vendor Properties

        /// <summary>
        /// Returning true lets the platform ask for symbols outside the GetSymbols list; those are
        /// resolved through GetNonFixedSymbol.
        /// </summary>
        public override bool AllowNonFixedList {
            get {
                return true;
            }
        }

        #endregion

        #region VendorMetaData

        /// <summary>
        /// Supplies the vendor name and one default connection with a single link. It also supplies
        /// a settings group holding a user field and two password-style fields; the second password
        /// field's name is the one Connect reads as the third credential.
        /// </summary>
        public static VendorMetaData GetVendorMetaData() {
            return new VendorMetaData {
                VendorName = StringTable.낿(),
                GetDefaultConnections = () => new List<ConnectionInfo> {
                    CreateDefaultConnectionInfo(
                        typeof(SelmeRenVendor).Assembly,
                        StringTable.낿(),
                        StringTable.낿(),
                        StringTable.남(),
                        links: new List<ConnectionInfoLink> {
                            new ConnectionInfoLink { Text = StringTable.낺(), URL = StringTable.낚() }
                        }
                    )
                },
                GetConnectionParameters = () => {
                    // A fresh settings list is built on each call. The group text and item names
                    // here are the lookup keys that Connect passes to GetValue.
                    return new List<SettingItem> {
                        new SettingItemGroup(
                            StringTable.넌(),
                            new List<SettingItem> {
                                new SettingItemString(LOGIN_PARAMETER_USER, StringTable.냯(), 0) { Text = loc._(StringTable.냸(), (string)null, StringTable.낸()) },
                                new SettingItemPassword(LOGIN_PARAMETER_PASSWORD, new PasswordHolder(StringTable.냯(), true, StringTable.냯()), 0) { Text = loc._(StringTable.낦(), (string)null, StringTable.낸()) },
                                new SettingItemPassword(StringTable.냶(), new PasswordHolder(StringTable.냯(), true, StringTable.냯()), 0) { Text = loc._(StringTable.낽(), (string)null, StringTable.낸()) }
                            },
                            0
                        )
                    };
                }
            };
        }

        #endregion

        #region Message handlers

        public override IList<MessageRule> GetRules(CancellationToken token) {

            return new List<MessageRule> {
                new MessageRule {
                    Name = StringTable.냬(),
                    Value = 4
                }
            };
        }

        /// <summary>
        /// Only market, limit and stop orders are offered, each with Day time-in-force.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) {
            var result = new List<OrderType>();

            result.Add(new MarketOrderType(TimeInForce.Day));
            result.Add(new LimitOrderType(TimeInForce.Day));
            result.Add(new StopOrderType(TimeInForce.Day));

            return result;
        }

        /// <summary>
        /// There are three outcomes. A missing Result returns null with error left null. A Result
        /// carrying an Error returns null with the error text and, when reject is true, also pushes
        /// a refusal deal ticket. Any other Result is returned as is.
        /// </summary>
        private TResult GetResult<TResult>(SelmeRenResponse<TResult> response, out string error, bool reject = false) where TResult : SelmeRenResult {
            error = null;

            if (response.Result == null) {
                return null;
            }

            if (response.Result.Error != null) {
                error = response.Result.Error.Text;
                if (reject) {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                }

                return null;
            }

            return response.Result;
        }

        /// <summary>
        /// Option symbols are recognised only by a fixed prefix. The same test routes
        /// GetNonFixedSymbol and decides whether greeks are subscribed.
        /// </summary>
        private static bool IsOption(string symbol) {
            return symbol.StartsWith(StringTable.납());
        }

        #endregion

        #region History

        /// <summary>
        /// Time aggregation is limited to daily bars of last prices. Tick history is requested in
        /// one-hour steps, and uncompleted bars may be built.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellation) {
            return new HistoryMetadata {
                AllowedAggregations = new[] { StringTable.낷(), StringTable.냂() },
                AllowedPeriodsHistoryAggregationTime = new[] { Period.DAY1 },
                AllowedBasePeriodsHistoryAggregationTime = new[] { BasePeriod.Day },
                AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
                AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last },
                DownloadingStep_Tick = TimeSpan.FromHours(1),
                BuildUncompletedBars = true
            };
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) {
            // Only tick and time aggregations are handled. Any other aggregation falls through to
            // the empty list at the end.
            switch (requestParameters.Aggregation) {
                case HistoryAggregationTick _: {
                        var ticks = new List<SelmeRenHistoricalTrade>();
                        SelmeRenTradeResult response;
                        // The start time begins at FromTime and moves forward page by page inside
                        // the loop.
                        var dt = requestParameters.FromTime;
                        do {
                            // Both bounds are converted through a system time-zone id taken from
                            // StringTable before the request. With reject set, a server error
                            // pushes a refusal ticket and yields null, which ends the loop at the
                            // next check.
                            response = GetResult(client.GetHistoricalTrades(requestParameters.SymbolId, TimeZoneInfo.ConvertTimeBySystemTimeZoneId(dt, StringTable.낤()), TimeZoneInfo.ConvertTimeBySystemTimeZoneId(requestParameters.ToTime, StringTable.낤()), MAX_TRADES_PER_REQUEST, requestParameters.CancellationToken), out _, true);

                            // A failed request or an empty page stops the paging, and the ticks
                            // gathered so far are still returned.
                            var trade = response?.Item?.Trades?.FirstOrDefault();
                            if (trade == null) {
                                break;
                            }
                            // The page's first trade becomes the start time of the next request.
                            dt = trade.DateTime;

                            // The page is reversed before it is appended, and trades at or after
                            // ToTime are dropped, so the end bound is exclusive.
                            ticks.AddRange(response.Item.Trades.AsEnumerable().Reverse().Where(i => i.DateTime < requestParameters.ToTime));
                        } while (response.TradesCount == MAX_TRADES_PER_REQUEST);

                        var history = new List<IHistoryItem>();
                        // Holds the ticks of the previous item so times can be forced strictly
                        // upward. For example, trades at ticks 100, 100 and 99 come out as 100,
                        // 101 and 102.
                        long time = 0;
                        foreach (var historyTick in ticks) {
                            IHistoryItem historyItem = new HistoryItemLast {
                                TicksLeft = historyTick.DateTime.Ticks,
                                Price = historyTick.Price,
                                Volume = historyTick.Volume
                            };

                            if (historyItem.TicksLeft <= time) {
                                historyItem.TicksLeft = time + 1;
                            }
                            time = historyItem.TicksLeft;
                            history.Add(historyItem);
                        }
                        return history;
                    }

                case HistoryAggregationTime aggregationTime: {
                        // The DAY1 period uses the full-history request. Any other period uses the
                        // interval request with the period multiplier. A failed request gives an
                        // empty list.
                        var response = GetResult(aggregationTime.Period == Period.DAY1 ? client.GetFullHistory(requestParameters.SymbolId, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken) : client.GetIntervals(requestParameters.SymbolId, aggregationTime.Period.PeriodMultiplier, requestParameters.FromTime, requestParameters.ToTime, requestParameters.CancellationToken), out _, true);

                        // The code flattens the nested interval lists and skips null ones. It
                        // keeps bars in the half-open range [FromTime, ToTime), sorts them by
                        // time, and maps ShareVolume to Volume and TotalTrades to Ticks.
                        return response == null
                            ? new List<IHistoryItem>()
                            : response.Intervals.Where(i => i.Intervals != null).SelectMany(i => i.Intervals).Where(i => i.DateTime >= requestParameters.FromTime && i.DateTime < requestParameters.ToTime).OrderBy(i => i.DateTime).Select(i => new HistoryItemBar {
                                TicksLeft = i.DateTime.Ticks,
                                Open = i.Open,
                                High = i.High,
                                Low = i.Low,
                                Close = i.Close,
                                Volume = i.ShareVolume,
                                Ticks = i.TotalTrades
                            }).ToList<IHistoryItem>();
                    }
            }

            return new List<IHistoryItem>();
        }

        #endregion

        #region Subscribe/Unsubscribe

        /// <summary>
        /// Each type opens its own feed. Any type also counts toward the shared per-symbol counter
        /// that controls the price-data and greeks feeds.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) {
            var symbol = parameters.SymbolId;
            var subscribeType = parameters.SubscribeType;

            switch (subscribeType) {
                case SubscribeQuoteType.Quote:
                    client.Subscribe(symbol, SelmeRenMarketDataType.Quotes);
                    break;

                case SubscribeQuoteType.Level2:
                    client.Subscribe(symbol, SelmeRenMarketDataType.Book);
                    break;

                case SubscribeQuoteType.Last:
                    // Accumulated volume is reset when a Last subscription starts, so the first
                    // Last reports only trades seen after it.
                    accumulatedVolumes[symbol] = 0;
                    client.Subscribe(symbol, SelmeRenMarketDataType.Trades);
                    // Recorded after the client subscribe call. OnNewMessage holds back any trade
                    // stamped before this time.
                    lastSubscriptionTimes[symbol] = Core.Instance.TimeUtils.DateTimeUtcNow;
                    break;

                default:
                    // An unsupported type throws before the counter is touched, so counts stay
                    // consistent.
                    throw new ArgumentOutOfRangeException();
            }

            // Example: subscribing Quote and then Level2 for one symbol moves the counter 0→1→2.
            // Price data is subscribed only at the step to 1.
            if (!subscriptionCounters.ContainsKey(symbol)) {
                subscriptionCounters[symbol] = 0;
            }

            subscriptionCounters[symbol]++;

            if (subscriptionCounters[symbol] == 1) {
                client.Subscribe(symbol, SelmeRenMarketDataType.PriceData);

                if (IsOption(symbol)) {
                    client.Subscribe(symbol, SelmeRenMarketDataType.Greeks);
                }
            }
        }

        /// <summary>
        /// This mirrors SubscribeSymbol and needs an earlier subscription for the symbol: with no
        /// counter entry, the dictionary indexer throws KeyNotFoundException.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) {
            var symbol = parameters.SymbolId;
            var subscribeType = parameters.SubscribeType;

            switch (subscribeType) {
                case SubscribeQuoteType.Quote:
                    client.Unsubscribe(symbol, SelmeRenMarketDataType.Quotes);
                    break;

                case SubscribeQuoteType.Level2:
                    client.Unsubscribe(symbol, SelmeRenMarketDataType.Book);
                    break;

                case SubscribeQuoteType.Last:
                    // The subscription time is removed before the feed is closed, so trades still
                    // arriving for the symbol are no longer pushed as Last.
                    lastSubscriptionTimes.Remove(symbol);
                    client.Unsubscribe(symbol, SelmeRenMarketDataType.Trades);
                    break;

                default:
                    throw new ArgumentOutOfRangeException();
            }

            // Example: with Quote and Level2 active, the counter goes 2→1→0. Price data, and
            // greeks for options, are closed only when it reaches zero.
            subscriptionCounters[symbol]--;
            if (subscriptionCounters[symbol] == 0) {
                client.Unsubscribe(symbol, SelmeRenMarketDataType.PriceData);
                if (IsOption(symbol)) {
                    client.Unsubscribe(symbol, SelmeRenMarketDataType.Greeks);
                }
            }
        }

        #endregion

        #region Quote handlers

        private void OnNewMessage(object sender, SelmeRenEventArgs eventArgs) {
            // Events without market data are ignored. The remaining cases are chosen by the
            // runtime type of the payload.
            if (eventArgs.MarketData == null) {
                return;
            }

            switch (eventArgs.MarketData) {
                case SelmeRenQuote quote: {
                        var quoteMessage = CreateQuote(quote);
                        PushMessage(quoteMessage);
                        break;
                    }

                case SelmeRenTrade trade: {
                        // A trade is processed only for a symbol already built through
                        // SetupSymbol, because its type decides the validity rules below.
                        if (symbolsCache.TryGetValue(trade.Symbol, out var symbol)) {
                            // && binds tighter than ||. A trade is valid when it is a regular
                            // trade that updates last and is not participant-only, or when it is
                            // an after-hours trade that is not trade-through-exempt.
                            var isValidTrade = trade.IsATrade && !trade.IsParticipantOnly && trade.IsUpdateLast || trade.IsAfterHoursTrade && !trade.IsTradeThroughExempt;
                            // Equities must also have at least 100 shares. Unknown and index
                            // symbols accept every trade, and other types keep the base rule.
                            switch (symbol.SymbolType) {
                                case SymbolType.Equities:
                                    isValidTrade = isValidTrade && trade.Size >= 100;
                                    break;
                                case SymbolType.Unknown:
                                case SymbolType.Indexes:
                                    isValidTrade = true;
                                    break;
                            }

                            // Volume is added for any volume-incrementing trade, valid or not.
                            // Example: an equity trade of 50 shares (rejected) and then one of 200
                            // (accepted) produce a Last with volume 250.
                            if (trade.IsIncrementVolume && trade.Size != null) {
                                accumulatedVolumes.TryGetValue(trade.Symbol, out var volume);
                                accumulatedVolumes[trade.Symbol] = volume + trade.Size.Value;
                            }

                            if (isValidTrade) {
                                var last = CreateLast(trade);
                                // The Last is pushed only while a Last subscription exists and its
                                // time is not later than the trade. CreateLast has already
                                // consumed the volume even when nothing is pushed.
                                if (lastSubscriptionTimes.TryGetValue(trade.Symbol, out var date) && date <= last.Time) {
                                    PushMessage(last);
                                }
                            }
                        }

                        break;
                    }

                case SelmeRenPriceData price: {
                        var dayBar = CreateDayBar(price);
                        PushMessage(dayBar);
                        break;
                    }

                case SelmeRenBookOrder order: {
                        // Book orders are upserted by order reference, so a repeated reference
                        // replaces the earlier order for that symbol.
                        if (!bookOrders.TryGetValue(order.Symbol, out var orders)) {
                            bookOrders.Add(order.Symbol, orders = new Dictionary<string, SelmeRenBookOrder>());
                        }

                        orders[order.OrderReference] = order;

                        var level2Quote = CreateLevel2Quote(order);
                        PushMessage(level2Quote);
                        break;
                    }

                case SelmeRenBookDelete delete:
                    // A delete for an unknown symbol or reference is ignored. Otherwise the stored
                    // order is removed and re-sent as a closed level so the platform drops that
                    // level.
                    if (bookOrders.TryGetValue(delete.Symbol, out var symbolOrders) && symbolOrders.TryGetValue(delete.OrderReference, out var deletedOrder)) {
                        symbolOrders.Remove(delete.OrderReference);

                        var closedQuote = CreateLevel2Quote(deletedOrder);
                        closedQuote.Closed = true;
                        PushMessage(closedQuote);
                    }

                    break;

                case SelmeRenPurgeBook purge: {
                        // A purge is sent as a DOMQuote built only from the symbol and the current
                        // UTC time.
                        var domQuote = CreateDomQuote(purge);
                        PushMessage(domQuote);
                        break;
                    }

                case SelmeRenGreeks stateData: {
                        // Greeks travel to the platform on a DayBar, the same message type used
                        // for daily price data.
                        var greeksBar = CreateDayBar(stateData);
                        PushMessage(greeksBar);
                        break;
                    }
            }
        }

        /// <summary>
        /// Missing prices and sizes become NaN through the nullable helpers, and the timestamp goes
        /// through ToDateTimeOrNow.
        /// </summary>
        private Quote CreateQuote(SelmeRenQuote quote) {
            var symbolId = quote.Symbol;
            var bid = NullableDoubleExtensions.ToDoubleOrNaN(quote.BidPrice);
            var bidSize = NullableDoubleExtensions.ToDoubleOrNaN(quote.BidSize);
            var ask = NullableDoubleExtensions.ToDoubleOrNaN(quote.AskPrice);
            var askSize = NullableDoubleExtensions.ToDoubleOrNaN(quote.AskSize);
            var time = NullableLongExtensions.ToDateTimeOrNow(quote.Timestamp);
            return new Quote(symbolId, bid, bidSize, ask, askSize, time);
        }
        /// <summary>
        /// Builds a Last whose time is strictly later than the previous Last for the symbol. Its
        /// volume is the volume accumulated since the previous Last.
        /// </summary>
        private Last CreateLast(SelmeRenTrade trade) {
            var symbolId = trade.Symbol;
            var price = NullableDoubleExtensions.ToDoubleOrNaN(trade.Price);
            var time = NullableLongExtensions.ToDateTimeOrNow(trade.Timestamp);

            if (!lastTradeTicks.TryGetValue(symbolId, out var lastTicks)) {
                lastTicks = 0;
            }
            // Example: when the previous Last was at tick 500 and this trade is stamped 500, the
            // new time becomes tick 501, keeping the original DateTimeKind.
            if (time.Ticks <= lastTicks) {
                time = new DateTime(lastTicks + 1, time.Kind);
            }

            lastTradeTicks[symbolId] = time.Ticks;
            // A symbol with no accumulated entry reports zero volume. Otherwise the stored sum is
            // reported and reset so it is not counted twice.
            if (!accumulatedVolumes.TryGetValue(symbolId, out var volume)) {
                volume = 0;
            } else {
                accumulatedVolumes[symbolId] = 0;
            }

            // Bid maps to Buy, Ask to Sell and Auto to NonQuoted. NotSet and any other value map
            // to Unknown.
            return new Last(symbolId, price, volume, time) {
                AggressorFlag =
                    trade.AggressorFlag == SelmeRenAggressorFlag.NotSet ? AggressorFlag.Unknown :
                        trade.AggressorFlag == SelmeRenAggressorFlag.Bid ? AggressorFlag.Buy :
                            trade.AggressorFlag == SelmeRenAggressorFlag.Ask ? AggressorFlag.Sell :
                                trade.AggressorFlag == SelmeRenAggressorFlag.Auto ? AggressorFlag.NonQuoted :
                                    AggressorFlag.Unknown
            };
        }

        /// <summary>
        /// Missing numeric fields become NaN, and a missing trade count becomes 0.
        /// </summary>
        private DayBar CreateDayBar(SelmeRenPriceData priceData) {
            return new DayBar(priceData.Symbol, NullableLongExtensions.ToDateTimeOrNow(priceData.Timestamp)) {
                Open = NullableDoubleExtensions.ToDoubleOrNaN(priceData.Open),
                High = NullableDoubleExtensions.ToDoubleOrNaN(priceData.High),
                Low = NullableDoubleExtensions.ToDoubleOrNaN(priceData.Low),
                PreviousClose = NullableDoubleExtensions.ToDoubleOrNaN(priceData.PreviousClose),
                ChangePercentage = NullableFloatExtensions.ToDoubleOrNaN(priceData.PercentageChange),
                Change = NullableDoubleExtensions.ToDoubleOrNaN(priceData.Change),
                Volume = NullableDoubleExtensions.ToDoubleOrNaN(priceData.AccumulatedVolume),
                Trades = priceData.TradeCount ?? 0
            };
        }

        /// <summary>
        /// Only the greek fields are filled. The bar is stamped with the current UTC time, not with
        /// any time from the greeks payload.
        /// </summary>
        private DayBar CreateDayBar(SelmeRenGreeks greeks) {
            return new DayBar(greeks.Symbol, Core.Instance.TimeUtils.DateTimeUtcNow) {
                IV = NullableDoubleExtensions.ToDoubleOrNaN(greeks.ImpliedVolatility),
                Delta = NullableDoubleExtensions.ToDoubleOrNaN(greeks.Delta),
                Vega = NullableDoubleExtensions.ToDoubleOrNaN(greeks.Vega),
                Gamma = NullableDoubleExtensions.ToDoubleOrNaN(greeks.Gamma),
                Theta = NullableDoubleExtensions.ToDoubleOrNaN(greeks.Theta),
                Rho = NullableDoubleExtensions.ToDoubleOrNaN(greeks.Rho)
            };
        }

        /// <summary>
        /// Bid orders map to Bid levels and every other side to Ask. The size is converted to lots
        /// when the symbol is cached.
        /// </summary>
        private Level2Quote CreateLevel2Quote(SelmeRenBookOrder order) {
            var priceType = order.OrderSide == SelmeRenSide.Bid ? QuotePriceType.Bid : QuotePriceType.Ask;
            var symbolId = order.Symbol;
            var orderReference = order.OrderReference;
            var price = NullableDoubleExtensions.ToDoubleOrNaN(order.Price);
            var size = NullableIntExtensions.ToDoubleOrNaN(order.Size);

            var time = NullableLongExtensions.ToDateTimeOrNow(order.Timestamp);

            var closed = false;
            // Example: an equity (lot 100) order of 300 shares gives size 3, while 50 shares gives
            // 0.5 and the level is marked closed. Uncached symbols keep the raw size and stay
            // open.
            if (symbolsCache.TryGetValue(symbolId, out var symbol)) {
                size /= symbol.LotSize;

                closed = size < 1;
            }

            return new Level2Quote(priceType, symbolId, orderReference, price, size, time) { Closed = closed };
        }

        private DOMQuote CreateDomQuote(SelmeRenPurgeBook purge) {
            return new DOMQuote(purge.Symbol, Core.Instance.TimeUtils.DateTimeUtcNow);
        }

        #endregion

        #region Exchanges

        public override IList<MessageExchange> GetExchanges(CancellationToken token) {
            // Each exchange code and name pair becomes one MessageExchange. SearchSymbols compares
            // the count of requested exchanges with this same collection.
            var exchanges = SelmeRenClient.Exchanges;
            var result = new List<MessageExchange>();

            foreach (var kvp in exchanges) {
                result.Add(new MessageExchange {
                    Id = kvp.Key,
                    ExchangeName = kvp.Value
                });
            }

            return result;
        }

        #endregion

        #region Symbol

        /// <summary>
        /// Sets the symbol types offered to the platform and the symbol ids that GetSymbols
        /// resolves at startup.
        /// </summary>
        static SelmeRenVendor() {
            supportedSymbolTypes = new[] { SymbolType.Indexes, SymbolType.Equities, SymbolType.ETF, SymbolType.Bonds, SymbolType.Forex, SymbolType.Futures, SymbolType.Options };
            defaultSymbols = new[] { "SPY", "QQQ", "$SPX", "IBM", "@ES" };
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) {
            return new MessageSymbolTypes {
                SymbolTypes = new List<SymbolType>(supportedSymbolTypes)
            };
        }

        /// <summary>
        /// Resolves each default id through GetNonFixedSymbol, one request per id. Ids that resolve
        /// to null are skipped.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token) {
            var result = new List<MessageSymbol>();

            foreach (var symbolId in defaultSymbols) {
                var symbol = GetNonFixedSymbol(new GetSymbolRequestParameters { SymbolId = symbolId, CancellationToken = token });
                if (symbol != null) {
                    result.Add(symbol);
                }
            }

            return result;
        }

        /// <summary>
        /// Uses two lookup paths. When only some exchanges are requested, each requested exchange
        /// is queried for its symbol list in parallel. When all are requested, one free-text lookup
        /// is made.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters) {
            var result = new List<MessageSymbolInfo>();

            var filter = requestParameters.FilterName;
            var exchangeIds = requestParameters.ExchangeIds;
            var symbolTypes = requestParameters.SymbolTypes;
            var token = requestParameters.CancellationToken;

            // Filtering by type is skipped when the requested type count matches the supported
            // count, which the code treats as "all types".
            var filterByType = symbolTypes.Count != supportedSymbolTypes.Length;

            if (exchangeIds.Count != SelmeRenClient.Exchanges.Count) {
                var lookup = new List<SelmeRenLookupItem>();
                // Runs one request per exchange with up to one worker per processor. A cancelled
                // token makes WithCancellation throw OperationCanceledException.
                exchangeIds.AsParallel().WithDegreeOfParallelism(Environment.ProcessorCount).WithCancellation(token).ForAll(i => {
                    var runtime = GetResult(client.GetSymbolList(i, null, filter, token), out _, true);
                    if (runtime != null) {
                        // List<T> is not thread-safe, so results from the parallel requests are
                        // appended under a lock on the list.
                        lock (lookup) {
                            lookup.AddRange(runtime.LookupData);
                        }
                    }
                });

                foreach (var symbolInfo in lookup) {
                    if (filterByType) {
                        // This path reads the instrument type directly. The free-text path below
                        // lower-cases its type string first, and both are matched with exact
                        // comparisons in GetSymbolType.
                        var symbolType = GetSymbolType(symbolInfo.EquityInfo.InstrumentType);
                        if (!symbolTypes.Contains(symbolType)) {
                            continue;
                        }
                    }

                    var symbol = CreateSymbol(symbolInfo);
                    result.Add(symbol);
                }
            }
            else {
                var lookup = client.Lookup(filter, token);

                foreach (var symbolInfo in lookup) {
                    if (filterByType) {
                        var symbolType = GetSymbolType(symbolInfo.SymbolType.ToLowerInvariant());
                        if (!symbolTypes.Contains(symbolType)) {
                            continue;
                        }
                    }

                    var symbol = CreateSymbol(symbolInfo);
                    result.Add(symbol);
                }
            }

            return result;
        }

        /// <summary>
        /// Options are served from optionItems when present, or else fetched and cached. Other
        /// symbols go through a lookup that must return an item with exactly the requested id,
        /// compared case-sensitively. No match returns null.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters) {
            var symbolId = requestParameters.SymbolId;
            var token = requestParameters.CancellationToken;

            if (IsOption(symbolId)) {
                if (optionItems.TryGetValue(symbolId, out var optionSymbol)) {
                    return CreateSymbol(optionSymbol);
                }

                // The option must appear in the returned chain under exactly the requested symbol.
                // A null chain or null items also yields null.
                var chain = client.GetOption(symbolId, token);
                var option = chain?.Items?.FirstOrDefault(i => i.Symbol == symbolId);
                if (option == null) {
                    return null;
                }

                optionItems[symbolId] = option;
                return CreateSymbol(option);
            }
            else {
                var symbol = client.Lookup(symbolId, token).FirstOrDefault(i => i.Symbol == requestParameters.SymbolId);
                if (symbol == null) {
                    return null;
                }

                return CreateSymbol(symbol);
            }
        }

        #endregion

        #region Futures

        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters) {
            var result = new List<MessageSymbolInfo>();

            // The lookup text is a StringTable prefix followed by the root, and it can return
            // other instruments.
            var lookup = client.Lookup(StringTable.냭() + requestParameters.Root, requestParameters.CancellationToken);
            foreach (var futureSymbol in lookup) {
                // Only items whose type string matches the futures type entry (case-insensitive)
                // and that parse as future symbols are kept.
                if (!futureSymbol.SymbolType.Equals(StringTable.너(), StringComparison.InvariantCultureIgnoreCase)) {
                    continue;
                }

                if (!TryParseFutureSymbol(futureSymbol.Symbol, out var expiryDate, out var root)) {
                    continue;
                }

                // The parsed root must equal the requested root, ignoring case. This drops lookup
                // hits that belong to other roots.
                if (!root.Equals(requestParameters.Root, StringComparison.InvariantCultureIgnoreCase)) {
                    continue;
                }

                var symbol = CreateSymbol(futureSymbol);
                result.Add(symbol);
            }

            return result;
        }

        #endregion

        #region Options

        /// <summary>
        /// Produces one series per distinct contract expiry in the underlier's chain. A missing
        /// chain gives an empty list.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters) {
            var result = new List<MessageOptionSerie>();

            var underlierId = requestParameters.UnderlierId;

            if (!TryGetOptionChain(underlierId, out var chain, requestParameters.CancellationToken)) {
                return result;
            }

            foreach (var expiryDate in chain.Items.Select(i => i.ContractInfo.ExpiryDate).Distinct()) {
                // This id format (underlier, separator, expiry) must match OptionSerieId in
                // CreateSymbol for option items, or strikes would not link to their series.
                result.Add(new MessageOptionSerie {
                    Id = $"{underlierId}{StringTable.난()}{expiryDate}",
                    UnderlierId = underlierId,

                    ExpirationDate = expiryDate
                });
            }

            return result;
        }

        /// <summary>
        /// Returns every contract in the cached or fetched chain whose expiry exactly equals the
        /// requested date.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters) {
            var result = new List<MessageSymbolInfo>();

            var underlierId = requestParameters.UnderlierId;
            if (!TryGetOptionChain(underlierId, out var items, requestParameters.CancellationToken)) {
                return result;
            }

            foreach (var i in items.Items.Where(i => i.ContractInfo.ExpiryDate == requestParameters.ExpirationDate)) {
                var symbol = CreateSymbol(i);
                result.Add(symbol);
            }

            return result.ToList();
        }

        #endregion

        #region Symbol helpers

        /// <summary>
        /// Chains are fetched once per underlier. A fetch that returns no items is not cached, so
        /// the next call tries again. A stored chain also indexes its contracts into optionItems
        /// for GetNonFixedSymbol.
        /// </summary>
        private bool TryGetOptionChain(string symbolId, out SelmeRenOptionChainResult chain, CancellationToken token) {
            if (optionChains.TryGetValue(symbolId, out chain)) {
                return true;
            }

            chain = client.GetOptionChain(symbolId, token);
            if (chain?.Items == null) {
                return false;
            }

            optionChains[symbolId] = chain;
            foreach (var item in chain.Items) {
                optionItems[item.Symbol] = item;
            }
            return true;
        }

        /// <summary>
        /// Builds a symbol from a per-exchange list item, using the unmodified instrument type.
        /// </summary>
        private MessageSymbol CreateSymbol(SelmeRenLookupItem symbolInfo) {
            var symbol = new MessageSymbol(symbolInfo.SymbolString) {
                ExchangeId = symbolInfo.Key.Exchange,
                Name = symbolInfo.SymbolString,
                Description = symbolInfo.EquityInfo.LongName,
                SymbolType = GetSymbolType(symbolInfo.EquityInfo.InstrumentType)
            };

            return SetupSymbol(symbol);
        }

        /// <summary>
        /// Builds a symbol from a free-text lookup item, lower-casing the type before mapping.
        /// </summary>
        private MessageSymbol CreateSymbol(SelmeRenSmartLookupItem symbolInfo) {
            var symbol = new MessageSymbol(symbolInfo.Symbol) {
                ExchangeId = symbolInfo.ExchangeCode,
                Name = symbolInfo.Symbol,
                Description = symbolInfo.Name,
                SymbolType = GetSymbolType(symbolInfo.SymbolType.ToLowerInvariant())
            };

            return SetupSymbol(symbol);
        }

        /// <summary>
        /// The option type is Call only when CallPut equals one StringTable entry; every other
        /// value is treated as Put.
        /// </summary>
        private MessageSymbol CreateSymbol(SelmeRenOptionChainItem option) {
            var symbol = new MessageSymbol(option.Symbol) {
                ExchangeId = option.Exchange,
                Name = option.Symbol,
                SymbolType = SymbolType.Options,

                UnderlierId = option.Root.Symbol,
                OptionSerieId = $"{option.Root.Symbol}{StringTable.난()}{option.ContractInfo.ExpiryDate}",

                ExpirationDate = option.ContractInfo.ExpiryDate,
                OptionType = option.ContractInfo.CallPut == StringTable.냣() ? OptionType.Call : OptionType.Put,
                StrikePrice = option.ContractInfo.Strike,
            };

            return SetupSymbol(symbol);
        }

        /// <summary>
        /// Applies the settings shared by all symbols, then fills futures expiry and root, then
        /// sets the equity lot size. Finally it stores the symbol in symbolsCache, where a newer
        /// object with the same id replaces the older one.
        /// </summary>
        private MessageSymbol SetupSymbol(MessageSymbol symbol) {
            symbol.HistoryType = HistoryType.Last;

            symbol.DeltaCalculationType = DeltaCalculationType.TickDirection;
            symbol.AvailableOptions = AvailableDerivatives.Options;
            symbol.DeltaCalculationType = DeltaCalculationType.AggressorFlag;

            symbol.VariableTickList = new List<VariableTick> {
                new VariableTick(0.00001, 1.0, null)
            };
            symbol.AllowCalculateRealtimeTicks = false;
            symbol.AllowCalculateRealtimeTrades = false;

            // A futures symbol that cannot be parsed keeps its type but gets no expiry or root;
            // only a log line records it.
            if (symbol.SymbolType == SymbolType.Futures) {
                if (TryParseFutureSymbol(symbol.Name, out var date, out var s)) {
                    symbol.ExpirationDate = date;
                    symbol.Root = s;

                    // A default date comes only from the short-symbol path of
                    // TryParseFutureSymbol, so such symbols become continuous contracts.
                    symbol.FutureContractType = date == default ? FutureContractType.Continuous : FutureContractType.Definite;
                }
                else {
                    Core.Instance.Loggers.Log(StringTable.넎() + symbol.Name);
                }
            }

            if (symbol.SymbolType == SymbolType.Equities) {
                // The lot size of 100 is what CreateLevel2Quote divides equity book sizes by.
                symbol.LotSize = 100;
            }

            // Cache registration is what lets trades and book sizes for this symbol be handled in
            // OnNewMessage.
            symbolsCache[symbol.Id] = symbol;

            return symbol;
        }

        /// <summary>
        /// Compares the string exactly and case-sensitively against StringTable entries. Several
        /// entries map to the same type (Indexes, Bonds, Options), and unmatched strings map to
        /// Unknown.
        /// </summary>
        private static SymbolType GetSymbolType(string instrumentType) {
            if (instrumentType == StringTable.냤()) {
                return SymbolType.Forex;
            }
            if (instrumentType == StringTable.냡()) {
                return SymbolType.Indexes;
            }
            if (instrumentType == StringTable.낙()) {
                return SymbolType.Equities;
            }
            if (instrumentType == StringTable.너()) {
                return SymbolType.Futures;
            }
            if (instrumentType == StringTable.낗()) {
                return SymbolType.Bonds;
            }
            if (instrumentType == StringTable.냕()) {
                return SymbolType.Indexes;
            }
            if (instrumentType == StringTable.냞()) {
                return SymbolType.Bonds;
            }
            if (instrumentType == StringTable.냼()) {
                return SymbolType.Bonds;
            }
            if (instrumentType == StringTable.냀()) {
                return SymbolType.Bonds;
            }
            if (instrumentType == StringTable.넄()) {
                return SymbolType.Options;
            }
            if (instrumentType == StringTable.냮()) {
                return SymbolType.Options;
            }
            if (instrumentType == StringTable.냴()) {
                return SymbolType.ETF;
            }
            if (instrumentType == StringTable.냖()) {
                return SymbolType.Unknown;
            }

            return SymbolType.Unknown;
        }

        /// <summary>
        /// The first character is treated as a prefix. The last character is a year digit and the
        /// one before it a month code, and everything in between is the root.
        /// </summary>
        private static bool TryParseFutureSymbol(string symbol, out DateTime date, out string root) {
            date = default;
            root = null;
            // Symbols shorter than four characters are taken as roots without expiry. For example
            // "@ES" gives root "ES" and a default date, while a single character fails.
            if (symbol.Length < 4) {
                if (symbol.Length > 1) {
                    root = symbol.Substring(1, symbol.Length - 1);
                    return true;
                }

                return false;
            }

            try {
                // The year digit is placed in the current decade. For example, digit 5 in a
                // current year ending in 2 gives the year ending in 5 of the same decade; the code
                // never rolls over into the next decade.
                var year = (int)char.GetNumericValue(symbol, symbol.Length - 1);
                var currentYear = Core.Instance.TimeUtils.DateTimeUtcNow.Year;
                year = currentYear - currentYear % 10 + year;

                // The second-to-last character is the month code, and the expiry day is the third
                // Friday of that month.
                var month = GetMonth(symbol[symbol.Length - 2]);
                var day = GetExpirationDay(year, month);

                date = new DateTime(year, month, day, 0, 0, 0, DateTimeKind.Utc);
                // Example: "@ESH5" has length 5, so Substring(1, 2) gives root "ES", with month 3
                // from 'H'.
                root = symbol.Substring(1, symbol.Length - 3);
            }
            catch (Exception ex) {
                // Any failure (an unknown month code, an impossible date) is logged and reported
                // as an unparsed symbol rather than thrown.
                Core.Instance.Loggers.Log(ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Maps the futures month letters F, G, H, J, K, M, N, Q, U, V, X and Z to months 1 through
        /// 12.
        /// </summary>
        private static int GetMonth(char monthCode) {
            int result;
            switch (monthCode) {
                case 'F':
                    result = 1;
                    break;
                case 'G':
                    result = 2;
                    break;
                case 'H':
                    result = 3;
                    break;
                case 'J':
                    result = 4;
                    break;
                case 'K':
                    result = 5;
                    break;
                case 'M':
                    result = 6;
                    break;
                case 'N':
                    result = 7;
                    break;
                case 'Q':
                    result = 8;
                    break;
                case 'U':
                    result = 9;
                    break;
                case 'V':
                    result = 10;
                    break;
                case 'X':
                    result = 11;
                    break;
                case 'Z':
                    result = 12;
                    break;
                default:
                    // Any other letter throws. TryParseFutureSymbol catches this and returns
                    // false.
                    throw new ArgumentOutOfRangeException($"{StringTable.냄()}{monthCode}{StringTable.냋()}");
            }

            return result;
        }

        /// <summary>
        /// Returns the third Friday of the month: the offset from the 1st to the first Friday, plus
        /// 14. Example: a month starting on Wednesday gives 5−3=2 and day 17. One starting on
        /// Saturday gives −1, adjusted to 6, and day 21.
        /// </summary>
        private static int GetExpirationDay(int year, int month) {
            var referenceDt = new DateTime(year, month, 1);
            const DayOfWeek DAY_OF_WEEK = DayOfWeek.Friday;
            var days = (int)DAY_OF_WEEK - (int)referenceDt.DayOfWeek;
            if (days < 0) {
                days += 7;
            }

            return referenceDt.AddDays(days + 14).Day;
        }

        #endregion
    }
}
