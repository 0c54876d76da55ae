/*
 * Converts Poloniex API models (orders, positions, trades, accounts, tickers, currencies, candles)
 * into the trading platform's message and history types, and holds the string and numeric
 * constants shared by the vendor. Every method is static and stateless and works on one input
 * value. The one piece of mutable shared state is ConnectionCancellationToken. GetAccount,
 * GetOpenOrder and GetOrderHistory call GetStatus and GetValue, so changing those two alters
 * several outputs. GetBarsFromTrades and GetLast build history from raw trades; the others map
 * fields one to one.
 */
using PoloniexVendor.PoloniexAPI.Models;
using PoloniexVendor.Resources;
using System;
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

// ReSharper disable once CheckNamespace
namespace PoloniexVendor
{
    internal static class PoloniexConstants
    {
        /// <summary>
        /// Titles of the two credential fields; the empty-key and empty-secret messages below pair
        /// with them.
        /// </summary>
        public const string APIKeyTitle = "API key";
        public const string SecretTitle = "Secret";

        /// <summary>
        /// Parameter names under which the two order-placement options are looked up.
        /// </summary>
        public const string SimulateMarketOrderParameterName = "simulateMarketOrder";
        public const string AggressiveLimitShiftParameterName = "aggressiveLimitShift";

        /// <summary>
        /// Used as the account asset in GetAccount and as the ExchangeId of every symbol in
        /// GetSymbol.
        /// </summary>
        public const string BitcoinCurrency = "BTC";
        public const string ExchangeAccount = "exchange";
        public const string MarginAccount = "margin";
        public const string LendingAccount = "lending";

        /// <summary>
        /// Group names for account additional info; GetAccount assigns each info row to one of
        /// these groups.
        /// </summary>
        public const string BalancesAdditionalInfoGroup = "#20.Balances";
        public const string MarginAdditionalInfoGroup = "#30.Margin";

        public const string ActivityAdditionalInfoGroup = "#40.Account activity";
        public const string FeeInfoAdditionalInfoGroup = "#50.Fee info";
        public const string InfoAdditionalInfoGroup = "#80.Info";

        public const string EmptyApiKeyMessage = "api key is empty";
        public const string EmptySecretMessage = "secret is empty";
        public const string InvalidOrderIdMessage = "Invalid order id";
        public const string CantFindPositionMessage = "Can`t find position";
        public const string NoTickerOrPriceMessage = "Can`t find ticker id, or market price";

        /// <summary>
        /// Default count for history requests, and a day limit for lending history.
        /// </summary>
        public const long DefaultGetHistoryCount = 50000;
        public const int LendingHistoryDaysLimit = 365;

        /// <summary>
        /// Two distinct index values, 0 and 1, that select between two kinds of lending history.
        /// </summary>
        public const int LendingHistoryLastIndex = 0;
        public const int LendingHistoryClosedIndex = 1;

        /// <summary>
        /// Static and settable, so one token is shared by every user of this class; it stays
        /// CancellationToken.None until something assigns it.
        /// </summary>
        public static CancellationToken ConnectionCancellationToken { get; set; } = CancellationToken.None;

        /// <summary>
        /// Returns Poloniex's period for bar interval
        /// </summary>
        public static int GetHistoryBarInterval(Period period)
        {
            // Whole seconds in the period, with any fraction truncated by integer division; for
            // example, a one-hour period gives 3600 and a one-minute period gives 60.
            return (int)(period.Ticks / TimeSpan.TicksPerSecond);
        }

        /// <summary>
        /// Returns PoloniexQuoteType
        /// </summary>
        public static PoloniexQuoteType GetQuoteType(SubscribeQuoteType type)
        {
            // Subscription types other than the three listed map to PoloniexQuoteType.None.
            switch (type)
            {
                case SubscribeQuoteType.Quote:
                    return PoloniexQuoteType.Ask;
                case SubscribeQuoteType.Level2:
                    return PoloniexQuoteType.Bid;
                case SubscribeQuoteType.Last:
                    return PoloniexQuoteType.Last;
                default:
                    return PoloniexQuoteType.None;
            }
        }

        /// <summary>
        /// Returns <see cref="MessageOpenOrder"/> from PoloniexOrder
        /// </summary>
        public static MessageOpenOrder GetOpenOrder(PoloniexOrder order)
        {
            var qty = 0.0;
            var filled = 0.0;

            // The order amount goes to exactly one of the two quantities, chosen by whether the
            // status is Filled.
            if (order.Status == PoloniexOrderStatus.Filled)
                filled = order.Amount;
            else
                qty = order.Amount;

            // Ticker may be null, in which case the symbol id passed is null; every open order is
            // reported as a good-till-cancel limit order.
            return new MessageOpenOrder(order.Ticker?.Id.ToString())
            {
                OrderId = order.OrderId.ToString(),
                AccountId = order.Account,
                Price = order.Price,
                TotalQuantity = qty,
                FilledQuantity = filled,
                Side = order.Side == PoloniexOrderSide.Buy ? Side.Buy : Side.Sell,
                OrderTypeId = OrderType.Limit,
                TimeInForce = TimeInForce.GoodTillCancel,
                LastUpdateTime = order.Date,
                Status = GetStatus(order.Status),
            };
        }

        /// <summary>
        /// Returns <see cref="MessageCloseOrder"/> from PoloniexOrder
        /// </summary>
        public static MessageCloseOrder GetCloseOrder(PoloniexOrder order)
        {
            return new MessageCloseOrder
            {
                OrderId = order.OrderId.ToString(),
            };
        }

        /// <summary>
        /// Returns <see cref="MessageOrderHistory"/> from PoloniexOrder
        /// </summary>
        public static MessageOrderHistory GetOrderHistory(PoloniexOrder order)
        {
            // Unlike GetOpenOrder, Ticker is dereferenced without a null check, so the order must
            // carry a ticker. LastUpdateTime is the current UTC time, not the order's own date.
            return new MessageOrderHistory(order.Ticker.Id.ToString())
            {
                AccountId = order.Account,
                OrderId = order.OrderId.ToString(),
                Price = order.Price,
                Side = order.Side == PoloniexOrderSide.Buy ? Side.Buy : Side.Sell,
                TotalQuantity = order.Amount,
                FilledQuantity = order.Status == PoloniexOrderStatus.Filled ? order.Amount : 0,
                Status = GetStatus(order.Status),
                TimeInForce = TimeInForce.GoodTillCancel,
                LastUpdateTime = Core.Instance.TimeUtils.DateTimeUtcNow,
                OrderTypeId = OrderType.Limit,
            };
        }

        /// <summary>
        /// Returns <see cref="MessageOpenPosition"/> from PoloniexPosition
        /// </summary>
        public static MessageOpenPosition GetOpenPosition(PoloniexPosition t) =>
            new MessageOpenPosition(t.Ticker?.Id.ToString())
            {
                AccountId = t.Account,
                OpenPrice = t.BasePrice,
                Quantity = Math.Abs(t.Amount),
                Side = t.Side == PoloniexOrderSide.Long ? Side.Buy : Side.Sell,
                PositionId = t.Symbol,
            };

        /// <summary>
        /// Returns <see cref="MessageClosePosition"/> from PoloniexPosition
        /// </summary>
        public static MessageClosePosition GetClosePosition(PoloniexPosition t) =>
            new MessageClosePosition
            {
                PositionId = t.Symbol,
            };

        /// <summary>
        /// Returns <see cref="MessageTrade"/> from PoloniexTrade
        /// </summary>
        public static MessageTrade GetTrade(PoloniexTrade t)
        {
            // Every trade is reported as a limit-order trade. The fee currency depends on side: a
            // buy is charged in the base currency on Amount, and a sell in the quoting currency on
            // Total. For example, buying 2 units with Fee 0.001 gives a fee of 0.002 base units.
            // AssetID is null when Ticker is null.
            var result = new MessageTrade
            {
                TradeId = t.GlobalTradeId.ToString(),
                AccountId = t.Account,
                OrderId = t.OrderId.ToString(),
                Price = t.Price,
                Quantity = t.Amount,
                Side = t.Side == PoloniexOrderSide.Buy ? Side.Buy : Side.Sell,
                SymbolId = t.Ticker?.Id.ToString(),
                DateTime = t.Date,
                OrderTypeId = OrderType.Limit,
                Fee = new PnLItem
                {
                    AssetID = (t.Side == PoloniexOrderSide.Buy ? t.Ticker?.BaseCurrency.Id : t.Ticker?.QuotingCurrency.Id)?.ToString(),
                    Value = (t.Side == PoloniexOrderSide.Buy ? t.Amount : t.Total) * t.Fee,
                },
            };

            return result;
        }

        /// <summary>
        /// Returns <see cref="MessageAccount"/>
        /// </summary>
        public static MessageAccount GetAccount(PoloniexAccount account)
        {
            // FeeInfo is read without a null check below, so a non-null fee info is a
            // precondition; MarginSummary may be null and only gates the margin rows.
            var type = account.Type;

            var fee = account.FeeInfo;
            var margin = account.MarginSummary;

            // Spot accounts become MessageCryptoAccount; margin and lending accounts become a
            // plain MessageAccount.
            MessageAccount result = type == PoloniexAccountType.Spot
                ? new MessageCryptoAccount()
                : new MessageAccount();

            result.AccountId = account.Name;
            result.AccountName = account.Name;
            result.AssetId = BitcoinCurrency;

            // These five rows are added for every account type. SortIndex orders rows within their
            // group. Fees are stored as fractions and multiplied by 100 with two decimals, so a
            // maker fee of 0.0015 is shown as 0.15 followed by the percent symbol.
            result.AccountAdditionalInfo = new()
            {
                new()
                {
                    Id = PoloniexResources.OrdersCount,
                    GroupInfo = ActivityAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.OrdersCount),
                    Hidden = false,
                    Value = account.OrdersCount,
                    SortIndex = 30,
                },
                new()
                {
                    Id = PoloniexResources.MakerFee,
                    GroupInfo = FeeInfoAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.MakerFee),
                    Hidden = false,
                    Value = GetValue(fee.MakerFee * 100, PoloniexResources.Percent, 2),
                    SortIndex = 10,
                },
                new()
                {
                    Id = PoloniexResources.TakerFee,
                    GroupInfo = FeeInfoAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.TakerFee),
                    Hidden = false,
                    Value = GetValue(fee.TakerFee * 100, PoloniexResources.Percent, 2),
                    SortIndex = 20,
                },
                new()
                {
                    Id = PoloniexResources.ThirtyDayVolume,
                    GroupInfo = FeeInfoAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.ThirtyDayVolume),
                    Hidden = false,
                    Value = GetValue(fee.ThirtyDayVolume, PoloniexResources.BitcoinSymbol),
                    SortIndex = 30,
                },
                new()
                {
                    Id = PoloniexResources.NextTier,
                    GroupInfo = FeeInfoAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.NextTier),
                    Hidden = false,
                    Value = GetValue(fee.NextTier, PoloniexResources.BitcoinSymbol, 0),
                    SortIndex = 40,
                },
            };

            // The PnL, position count and margin rows appear only for a margin account that also
            // has a margin summary; a margin account without one gets only the common five rows.
            if (type == PoloniexAccountType.Margin && margin != null)
            {
                result.AccountAdditionalInfo.Add(new()
                {
                    Id = PoloniexResources.PnL,
                    GroupInfo = ActivityAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.PnL),
                    Hidden = false,
                    Value = GetValue(account.OpenPnL, PoloniexResources.BitcoinSymbol),
                    SortIndex = 10,
                });
                result.AccountAdditionalInfo.Add(new()
                {
                    Id = PoloniexResources.PositionsCount,
                    GroupInfo = ActivityAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.PositionsCount),
                    Hidden = false,
                    Value = account.PositionsCount,
                    SortIndex = 20,
                });
                result.AccountAdditionalInfo.Add(new()
                {
                    Id = PoloniexResources.CollateralValue,
                    GroupInfo = MarginAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.CollateralValue),
                    Hidden = false,
                    Value = GetValue(margin.TotalValue, PoloniexResources.BitcoinSymbol),
                    SortIndex = 10,
                });
                result.AccountAdditionalInfo.Add(new()
                {
                    Id = PoloniexResources.PositionsValue,
                    GroupInfo = MarginAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.PositionsValue),
                    Hidden = false,
                    Value = GetValue(margin.PnL, PoloniexResources.BitcoinSymbol),
                    SortIndex = 20,
                });
                result.AccountAdditionalInfo.Add(new()
                {
                    Id = PoloniexResources.LendingFees,
                    GroupInfo = MarginAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.LendingFees),
                    Hidden = false,
                    Value = GetValue(margin.LendingFees, PoloniexResources.BitcoinSymbol),
                    SortIndex = 30,
                });
                result.AccountAdditionalInfo.Add(new()
                {
                    Id = PoloniexResources.NetValue,
                    GroupInfo = MarginAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.NetValue),
                    Hidden = false,
                    Value = GetValue(margin.NetValue, PoloniexResources.BitcoinSymbol),
                    SortIndex = 40,
                });
                result.AccountAdditionalInfo.Add(new()
                {
                    Id = PoloniexResources.BorrowedSymbol,
                    GroupInfo = MarginAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.BorrowedSymbol),
                    Hidden = false,
                    Value = GetValue(margin.TotalBorrowedValue, PoloniexResources.BitcoinSymbol),
                    SortIndex = 50,
                });
                // With nothing borrowed, the current-margin row shows PoloniexResources.NoneSymbol
                // instead of a percentage.
                result.AccountAdditionalInfo.Add(new()
                {
                    Id = PoloniexResources.CurrentMargin,
                    GroupInfo = MarginAdditionalInfoGroup,
                    NameKey = loc.key(PoloniexResources.CurrentMargin),
                    Hidden = false,
                    Value = margin.TotalBorrowedValue > 0 ? GetValue(margin.CurrentMargin * 100, PoloniexResources.Percent, 2): PoloniexResources.NoneSymbol,
                    SortIndex = 60,
                });
            }

            return result;
        }

        /// <summary>
        /// Returns <see cref="MessageSymbol"/>
        /// </summary>
        public static MessageSymbol GetSymbol(PoloniexTicker t)
        {
            // Every symbol gets a fixed 1e-8 tick and lot step and a 0.000001 minimum lot. The
            // realtime-calculation flags are all switched off.
            var result = new MessageSymbol(t.Id.ToString())
            {
                ExchangeId = BitcoinCurrency,
                Name = t.PlatformSymbol,
                Description = t.Description,
                ProductAssetId = t.BaseCurrency.Id.ToString(),
                QuotingCurrencyAssetID = t.QuotingCurrency.Id.ToString(),

                HistoryType = HistoryType.Last,

                SymbolType = SymbolType.Crypto,

                DeltaCalculationType = DeltaCalculationType.Percents,

                VariableTickList = new List<VariableTick>
                {
                    new VariableTick(1e-8, 1),
                },

                LotSize = 1,
                LotStep = 1e-8,

                NotionalValueStep = 1e-8,
                MinLot = .000001,
                MaxLot = 2147483647,

                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTrades = false,
                AllowCalculateRealtimeVolume = false,
                AllowAbbreviatePriceByTickSize = true,
            };

            return result;
       }

        /// <summary>
        /// Returns <see cref="MessageAsset"/>
        /// </summary>
        public static MessageAsset GetAsset(PoloniexCurrency t) =>
            new MessageAsset
            {
                Id = t.Id.ToString(),
                Name = t.Name,
                Description = t.Description,
                MinimumChange = 1e-8,
            };

        /// <summary>
        /// Returns <see cref="HistoryItemBar"/>
        /// </summary>
        public static HistoryItemBar GetBar(PoloniexCandle t) =>
            new HistoryItemBar
            {
                TicksLeft = t.Date.Ticks,
                Close = t.Close,
                High = t.High,
                Low = t.Low,
                Open = t.Open,
                Volume = t.Volume,
            };


        /// <summary>
        /// Returns <see cref="HistoryItemLast"/>
        /// </summary>
        public static HistoryItemLast GetLast(PoloniexTrade t, IHistoryItem lastSendItem) =>
            new HistoryItemLast
            {
                TicksLeft = lastSendItem != null && t.Date.Ticks <= lastSendItem.TicksLeft ? lastSendItem.TicksLeft + 1 : t.Date.Ticks,
                Price = t.Price,
                Volume = t.Total,
            };

        /// <summary>
        /// Returns <see cref="List{HistoryItemBar}"/> calculated from trades
        /// </summary>
        public static List<HistoryItemBar> GetBarsFromTrades(List<PoloniexTrade> trades)
        {
            // Groups trades into one-minute bars. The first trade of each bar sets Close and the
            // last one sets Open, so the list is read as newest first. An empty list gives an
            // empty result.
            var items = new List<HistoryItemBar>();

            if (trades.Count > 0)
            {
                var item = new HistoryItemBar();

                for (var i = 0; i < trades.Count; i++)
                {
                    var trade = trades[i];
                    // The next trade is looked at to decide whether the current bar ends after
                    // this trade.
                    var nextTrade = i < trades.Count - 1 ? trades[i + 1] : null;
 
                    // A zero TicksLeft marks a fresh bar. Its left time is the trade time with
                    // seconds and below dropped, so 10:05:40.3 gives 10:05:00.
                    if (item.TicksLeft == 0)
                    {
                        item.TicksLeft = new DateTime(trade.Date.Year, trade.Date.Month, trade.Date.Day, trade.Date.Hour, trade.Date.Minute, 0).Ticks;
                        item.Close = trade.Price;
                    }

                    // High starts from the default 0, and Low uses 0 as its not-yet-set marker, so
                    // the first trade sets both.
                    item.High = Math.Max(item.High, trade.Price);
                    item.Low = item.Low != 0 ? Math.Min(item.Low, trade.Price) : trade.Price;
                    item.Volume += trade.Amount;
                    item.Ticks++;

                    // The bar stays open while the next trade is at or after the bar's minute
                    // start. For trades at 10:05:40, 10:05:10 and 10:04:50, the first two form the
                    // 10:05 bar with Close from 10:05:40 and Open from 10:05:10. The third starts
                    // a 10:04 bar that the last iteration closes.
                    if (nextTrade is not null && nextTrade.Date.Ticks >= item.TicksLeft)
                        continue;

                    item.Open = trade.Price;

                    items.Add(item);

                    item = new HistoryItemBar();
                }
            }

            return items;
        }

        /// <summary>
        /// Returns DayBar from PoloniexTicker
        /// </summary>
        public static DayBar GetBar(PoloniexTicker t)
        {
            // Recovers the previous close from the last price and the fractional change. For
            // example, Last 110 with PercentChange 0.1 gives a previous close of 100, a Change of
            // 10 and a ChangePercentage of 10.
            var prev = t.Last / (1 + t.PercentChange);
            var delta = prev * t.PercentChange;

            var bar = new DayBar(t.Id.ToString(), Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                Bid = t.HighestBid,
                Ask = t.LowestAsk,
                Last = t.Last,
                High = t.High24hr,
                Low = t.Low24hr,
                Volume = t.BaseVolume,
                ChangePercentage = t.PercentChange * 100,
                Change = delta,
                PreviousClose = prev,
            };

            return bar;
        }

        /// <summary>
        /// Only fill-or-kill and immediate-or-cancel have labels; any other time in force yields an
        /// empty string.
        /// </summary>
        public static string GetStatusString(TimeInForce tim)
        {
            switch (tim)
            {
                case TimeInForce.FillOrKill:
                    return PoloniexResources.FOK;

                case TimeInForce.ImmediateOrCancel:
                    return PoloniexResources.IOC;

                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// The number format is PoloniexResources.FormatPattern with the digit count appended, 8 by
        /// default. The formatted number and the symbol are then placed into
        /// PoloniexResources.ValueFormat.
        /// </summary>
        public static string GetValue(double value, string symbol = "", int maximumFractionDigits = 8)
            => string.Format(PoloniexResources.ValueFormat, value.ToString(PoloniexResources.FormatPattern + maximumFractionDigits), symbol);

        /// <summary>
        /// Compares against the localized account names; any string that matches none of them, null
        /// included, falls back to Spot.
        /// </summary>
        public static PoloniexAccountType GetAccountType(string s)
        {
            if (s == PoloniexResources.Exchange)
                return PoloniexAccountType.Spot;

            if (s == PoloniexResources.Margin)
                return PoloniexAccountType.Margin;

            if (s == PoloniexResources.Lending)
                return PoloniexAccountType.Lending;

            return PoloniexAccountType.Spot;
        }

        /// <summary>
        /// An iterator, so nothing runs until the result is enumerated. A null dictionary yields no
        /// quotes. Sell and Ask sides produce ask quotes and any other side produces bid quotes.
        /// Each quote id is a fixed prefix plus the price, so every price level on a side has its
        /// own id.
        /// </summary>
        public static IEnumerable<Level2Quote> GetQuotes(string symbol, DateTime now, IDictionary<double, double> levels, PoloniexOrderSide type)
        {
            if (levels != null)
            {
                foreach (var level in levels)
                {
                    var quotePriceType = type != PoloniexOrderSide.Sell && type != PoloniexOrderSide.Ask ? QuotePriceType.Bid : QuotePriceType.Ask;

                    var price = level.Key;
                    var size = level.Value;

                    var result = new Level2Quote(quotePriceType, symbol, $"{PoloniexResources.Level2QuoteId}{price}", price, size, now);

                    yield return result;
                }
            }
        }

        /// <summary>
        /// Only Filled and Canceled map to distinct platform statuses; Active, PartiallyFilled and
        /// any other value all map to Opened.
        /// </summary>
        public static OrderStatus GetStatus(PoloniexOrderStatus poloniexStatus)
        {
            switch (poloniexStatus)
            {
                case PoloniexOrderStatus.Filled:
                    return OrderStatus.Filled;
                case PoloniexOrderStatus.Canceled:
                    return OrderStatus.Cancelled;
                case PoloniexOrderStatus.Active:
                    return OrderStatus.Opened;
                case PoloniexOrderStatus.PartiallyFilled:
                    return OrderStatus.Opened;
                default:
                    return OrderStatus.Opened;
            }
        }

        /// <summary>
        /// Extension method on PoloniexTradeSide; values outside the three named ones get the
        /// unknown label.
        /// </summary>
        public static string GetTradeSideString(this PoloniexTradeSide t)
        {
            switch (t)
            {
                case PoloniexTradeSide.Sell:
                    return PoloniexResources.SideSell;

                case PoloniexTradeSide.Buy:
                    return PoloniexResources.SideBuy;

                case PoloniexTradeSide.None:
                    return PoloniexResources.SideNone;

                default:
                    return PoloniexResources.SideUnknown;
            }
        }

        /// <summary>
        /// Splits on underscores and swaps the two parts, joined by PoloniexResources.Slash, so
        /// "A_B" becomes B, slash, A. Input with no underscore or more than one gives an empty
        /// string, and a null symbol throws.
        /// </summary>
        public static string GetDescription(string symbol)
        {
            string[] tokens = symbol.Split('_');
            if (tokens.Length == 2)
                return tokens[1] + PoloniexResources.Slash + tokens[0];

            return string.Empty;
        }

        /// <summary>
        /// Localization keys for six resource strings, built once when the class is first used.
        /// </summary>
        static string[] amounts = new[]
        {
            loc.key(PoloniexResources.Bitcoin),
            loc.key(PoloniexResources.SideBuy),
            loc.key(PoloniexResources.Leverage),
            loc.key(PoloniexResources.FiatMoney),
            loc.key(PoloniexResources.MaintenanceMargin),
            loc.key(PoloniexResources.RequiredMargin),
        };
    }
}
