/*
 * Keeps, for each rounded price of the symbol set in CurrentSymbol, the trade volume built up on
 * the ask, bid and last sides. Trades from the symbol's NewLast event are added to the level at
 * their rounded price. NewQuote moves compare each rounded ask and bid with the previous ones, and
 * restart the side volume of levels the quote passed over once those levels have been idle longer
 * than the configured delay. A resetter chosen by ResetType can also clear the ask and bid volume
 * of every level through OnResetTriggered. The shared levels dictionary is emptied when the
 * symbol, the custom tick size or calculation availability changes.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations;
using System;
using System.Collections.Generic;
using System.Linq;

namespace 난
{
    /// <summary>
    /// Each key is a price rounded with RoundPriceToTickSize, using either the symbol tick size or
    /// the data model's custom tick size, so every lookup and insert must round the same way or it
    /// will miss existing levels.
    /// </summary>
    internal class RecentCumulativeLevelsCalculator : 너.너냋
    {
        /// <summary>
        /// Rounded bid and ask of the previous quote; 0 means no quote yet, which
        /// UpdatePassedLevels treats as having no previous price and skips.
        /// </summary>
        private double lastBid;
        private double lastAsk;
        private readonly DOMDataModelBase dataModel;
        /// <summary>
        /// A concurrent dictionary, so the reset and sum methods can enumerate Values while the
        /// trade and quote handlers add entries without the enumeration throwing.
        /// </summary>
        private readonly IDictionary<double, PreparedValues> levels;
        private Symbol currentSymbol;
        private DeltaCalculationTypeWithDefault deltaCalculation;
        private double resetLastCumulatedTradeSizeDelay;
        /// <summary>
        /// The same delay in DateTime ticks, kept so each passed-level check compares tick counts
        /// directly.
        /// </summary>
        private double resetLastCumulatedTradeSizeDelayTicks;
        private readonly TimeResetter timeResetter;
        private readonly TradesCountResetter secondaryResetter;
        private readonly TradingDayResetter symbolResetter;
        /// <summary>
        /// When false, quotes still update lastAsk and lastBid but no passed level is stamped or
        /// restarted.
        /// </summary>
        private bool resetLastCumulatedTradeSizeEnabled;
        private 너.ResetType resetType;
        private 너.IResetter activeResetter;
        /// <summary>
        /// Resolved from deltaCalculation for the current symbol and recomputed by both setters;
        /// OnNewLast uses it to pick the side of each trade.
        /// </summary>
        private DeltaCalculationType deltaCalculationType;

        public override Symbol CurrentSymbol
        {
            get => currentSymbol;
            set
            {
                // Clears first so levels rounded for the old symbol never mix with the new one's.
                낣();
                if (currentSymbol != null)
                {
                    Unsubscribe(currentSymbol);
                }

                currentSymbol = value;
                if (currentSymbol != null)
                {
                    Subscribe(currentSymbol);
                    deltaCalculationType = deltaCalculation.ConvertToDeltaCalculationType(currentSymbol);
                }

                // Passed on even when null, unlike the subscription and delta resolution above.
                symbolResetter.CurrentSymbol = value;
            }
        }

        public DeltaCalculationTypeWithDefault DeltaCalculation
        {
            get => deltaCalculation;
            set
            {
                deltaCalculation = value;
                if (CurrentSymbol != null)
                {
                    deltaCalculationType = value.ConvertToDeltaCalculationType(CurrentSymbol);
                }
            }
        }

        public double ResetLastCumulatedTradeSizeDelay
        {
            get => resetLastCumulatedTradeSizeDelay;
            set
            {
                resetLastCumulatedTradeSizeDelay = value;
                // One second is 10,000,000 DateTime ticks, so the default 2.5 becomes 25,000,000
                // ticks.
                resetLastCumulatedTradeSizeDelayTicks = value * 10000000;
            }
        }

        internal 너.ResetType ResetType
        {
            get => resetType;
            private set
            {
                resetType = value;
                if (activeResetter != null)
                {
                    // Detaches the old resetter first, so it can no longer clear levels after the
                    // switch.
                    activeResetter.낒(OnResetTriggered);
                }

                switch (value)
                {
                    case 너.ResetType.ByTime:
                        activeResetter = timeResetter;
                        break;
                    case 너.ResetType.ByTradesCount:
                        activeResetter = secondaryResetter;
                        break;
                    case 너.ResetType.ByTradingDay:
                        activeResetter = symbolResetter;
                        break;
                    // None lands here, so that type has no resetter and only the passed-level check
                    // clears old volume.
                    default:
                        activeResetter = null;
                        break;
                }

                if (activeResetter != null)
                {
                    // Restarts the chosen resetter through its parameterless 낒 before attaching,
                    // so a leftover window does not fire at once.
                    activeResetter.낒();
                    activeResetter.낿(OnResetTriggered);
                }
            }
        }

        public RecentCumulativeLevelsCalculator(DOMDataModelBase model, DeltaCalculationTypeWithDefault calculation)
        {
            dataModel = model;
            // CurrentSymbol is still null here, so the setter only stores the value and resolves
            // the delta type later, in the CurrentSymbol setter.
            DeltaCalculation = calculation;
            ResetLastCumulatedTradeSizeDelay = 2.5;
            levels = new System.Collections.Concurrent.ConcurrentDictionary<double, PreparedValues>();
            timeResetter = new TimeResetter();
            secondaryResetter = new TradesCountResetter();
            symbolResetter = new TradingDayResetter();
            // Must come after the three resetters are built, because the setter assigns them by
            // reference; with None the active resetter stays null.
            ResetType = 너.ResetType.None;
            resetLastCumulatedTradeSizeEnabled = true;
            dataModel.CustomTickSizeChanged += OnCustomTickSizeChanged;
        }

        internal bool 낿(double price, out PreparedValues level)
        {
            return levels.TryGetValue(price, out level);
        }

        /// <summary>
        /// Resets the chosen sides of every level with 0L; flags can be combined, e.g. Ask | Bid
        /// resets both and leaves Last alone.
        /// </summary>
        internal void 낿(RecentCumulativeLevelType levelType)
        {
            if (!CanCalculate)
            {
                return;
            }

            var resetAsk = levelType.HasFlag(RecentCumulativeLevelType.Ask);
            var resetBid = levelType.HasFlag(RecentCumulativeLevelType.Bid);
            var resetLast = levelType.HasFlag(RecentCumulativeLevelType.Last);
            foreach (var level in levels.Values)
            {
                if (resetAsk)
                {
                    level.Ask.Reset(0L);
                }

                if (resetBid)
                {
                    level.Bid.Reset(0L);
                }

                if (resetLast)
                {
                    level.Last.Reset(0L);
                }
            }
        }

        /// <summary>
        /// Empties all levels, restarts the active resetter, and zeroes the previous quote prices
        /// so the next quote is not compared with a stale price.
        /// </summary>
        internal void 낣()
        {
            levels?.Clear();
            activeResetter?.낒();
            lastAsk = 0;
            lastBid = 0;
        }

        /// <summary>
        /// Drives the ByTime resetter with the current UTC time, because OnNewLast does not pass
        /// trades to that resetter; without regular calls here, time-based resets never fire.
        /// </summary>
        internal void 냯()
        {
            if (!CanCalculate)
            {
                return;
            }

            if (ResetType == 너.ResetType.ByTime)
            {
                timeResetter.낿(Core.Instance.TimeUtils.DateTimeUtcNow.Ticks);
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var separatorGroup = new SettingItemSeparatorGroup(loc._(g.qf.냯냣(), null, g.qf.냯넎()), 40);
                var settings = new List<SettingItem>();
                // Sort index 10 puts the delay first; the resetter groups use 30 and the base
                // settings 40, all under one separator group.
                var delayItem = new SettingItemDouble(g.qf.냯냤(), ResetLastCumulatedTradeSizeDelay, 10)
                {
                    Minimum = 0,
                    Maximum = 1000000,
                    Increment = 0.01,
                    DecimalPlaces = 2,
                    UseEnabilityToggler = true,
                    Enabled = resetLastCumulatedTradeSizeEnabled,
                    SeparatorGroup = separatorGroup,
                    Text = loc._(g.qf.냯냡(), null, g.qf.냯넎())
                };
                settings.Add(delayItem);
                // The values 1, 2 and 3 are also what BindToResetType attaches as visibility
                // conditions, so each group is shown only when its reset type is selected.
                var timeItem = new SelectItem(loc._(너.ResetType.ByTime.GetDescription(), null, g.qf.냯넎()), 1);
                var secondaryItem = new SelectItem(loc._(너.ResetType.ByTradesCount.GetDescription(), null, g.qf.냯넎()), 2);
                var symbolItem = new SelectItem(loc._(너.ResetType.ByTradingDay.GetDescription(), null, g.qf.냯넎()), 3);
                // The numbers 0–3 are cast straight back to 너.ResetType in the setter, so they must equal
                // that enum's values.
                var resetTypeItem = new SettingItemSelectorLocalized(g.qf.냯낙(), new SelectItem(g.qf.냐(), (int)ResetType), new List<SelectItem>
                {
                    new SelectItem(loc._(너.ResetType.None.GetDescription(), null, g.qf.냯넎()), 0),
                    timeItem,
                    secondaryItem,
                    symbolItem
                }, 20)
                {
                    Text = loc._(g.qf.냯낤(), null, g.qf.냯넎()),
                    SeparatorGroup = separatorGroup
                };
                settings.Add(resetTypeItem);
                // Each resetter's own items are copied, tagged with the shared separator and
                // visibility relation, and wrapped in a named group that the setter later reads
                // back by that name.
                var timeSettings = timeResetter.Settings.ToList();
                timeSettings.ForEach(item => BindToResetType(item, separatorGroup, timeItem));
                settings.Add(new SettingItemGroup(g.qf.냯낗(), timeSettings, 0));
                var secondarySettings = secondaryResetter.Settings.ToList();
                secondarySettings.ForEach(item => BindToResetType(item, separatorGroup, secondaryItem));
                settings.Add(new SettingItemGroup(g.qf.냯냕(), secondarySettings, 0));
                var symbolSettings = symbolResetter.Settings.ToList();
                symbolSettings.ForEach(item => BindToResetType(item, separatorGroup, symbolItem));
                settings.Add(new SettingItemGroup(g.qf.냯냀(), symbolSettings, 0));
                var baseSettings = base.Settings;
                // Base items are moved to the end, sort index 40, inside the same separator group.
                foreach (var item in baseSettings)
                {
                    item.SortIndex = 40;
                    item.SeparatorGroup = separatorGroup;
                }

                settings.AddRange(baseSettings);
                return settings;
            }
            set
            {
                // Items are found by name; anything missing keeps its current value, and base
                // settings are always applied last.
                var holder = new SettingsHolder(value);
                if (holder.TryGetValue(g.qf.냯냤(), out var item))
                {
                    ResetLastCumulatedTradeSizeDelay = (double)item.Value;
                    // An item without the enable toggler counts as enabled, so the passed-level
                    // reset stays on.
                    if (!item.UseEnabilityToggler)
                    {
                        item.Enabled = true;
                    }

                    resetLastCumulatedTradeSizeEnabled = item.Enabled;
                }

                if (holder.TryGetValue(g.qf.냯낙(), out item) && item.Value is SelectItem selected)
                {
                    // Goes through the ResetType setter, which swaps the active resetter and its
                    // event subscription.
                    ResetType = (너.ResetType)selected.Value;
                }

                if (holder.TryGetValue(g.qf.냯낗(), out item) && item.Value is IList<SettingItem> timeSettings)
                {
                    timeResetter.Settings = timeSettings;
                }

                if (holder.TryGetValue(g.qf.냯냕(), out item) && item.Value is IList<SettingItem> secondarySettings)
                {
                    secondaryResetter.Settings = secondarySettings;
                }

                if (holder.TryGetValue(g.qf.냯냀(), out item) && item.Value is IList<SettingItem> symbolSettings)
                {
                    symbolResetter.Settings = symbolSettings;
                }

                base.Settings = value;
            }
        }

        private static void BindToResetType(SettingItem item, SettingItemSeparatorGroup separatorGroup, SelectItem resetTypeItem)
        {
            item.SeparatorGroup = separatorGroup;
            item.SortIndex = 30;
            // Makes the item visible only while the reset-type selector has resetTypeItem
            // selected.
            item.Relation = new SettingItemRelationVisibility(g.qf.냯낙(), new object[] { resetTypeItem });
        }

        private void Subscribe(Symbol symbol)
        {
            if (symbol == null)
            {
                return;
            }

            symbol.NewLast += OnNewLast;
            symbol.NewQuote += OnNewQuote;
        }

        private void Unsubscribe(Symbol symbol)
        {
            if (symbol == null)
            {
                return;
            }

            symbol.NewLast -= OnNewLast;
            symbol.NewQuote -= OnNewQuote;
        }

        /// <summary>
        /// Counts a trade at its rounded price on the Last side and, when the delta type gives a
        /// direction, on the bid or ask side.
        /// </summary>
        private void OnNewLast(Symbol symbol, Last last)
        {
            if (!CanCalculate)
            {
                return;
            }

            if (ResetType != 너.ResetType.ByTime)
            {
                // Every type but ByTime sees each trade here; ByTime is driven from the UTC clock
                // instead, and with None the resetter is null.
                activeResetter?.낿(last);
            }

            var price = dataModel.UseCustomTickSize ? CurrentSymbol.RoundPriceToTickSize(last.Price, dataModel.CustomTickSize) : CurrentSymbol.RoundPriceToTickSize(last.Price);
            if (!levels.TryGetValue(price, out var level))
            {
                // A trade at a new price creates its level on demand.
                levels[price] = level = new PreparedValues();
            }

            // Assigned, not OR-ed, so the flags show only this trade's changes: Last, plus Bid or
            // Ask.
            level.ChangedLevels = RecentCumulativeLevelType.Last;
            var isBidSide = false;
            var isAskSide = false;
            // Any other delta type leaves both flags false, so only Last is updated.
            switch (deltaCalculationType)
            {
                case DeltaCalculationType.Aggressor:
                    // A sell aggressor counts on the bid side and a buy aggressor on the ask side;
                    // with Tick, a down-tick maps to bid and an up-tick to ask.
                    isBidSide = last.AggressorFlag == AggressorFlag.Sell;
                    isAskSide = last.AggressorFlag == AggressorFlag.Buy;
                    break;
                case DeltaCalculationType.Tick:
                    isBidSide = last.TickDirection == TickDirection.DownTick;
                    isAskSide = last.TickDirection == TickDirection.UpTick;
                    break;
            }

            RecentFilledData sideLevel = null;
            if (isBidSide)
            {
                sideLevel = level.Bid;
                level.ChangedLevels |= RecentCumulativeLevelType.Bid;
            }
            else if (isAskSide)
            {
                sideLevel = level.Ask;
                level.ChangedLevels |= RecentCumulativeLevelType.Ask;
            }

            sideLevel?.OnTrade(last);

            // When the data model reports a price direction change, Last at this price is reset
            // with the trade time before the trade is added.
            if (dataModel.CurrentPriceDirection != TradePriceDirection.NoChanged)
            {
                level.Last.Reset(last.Time.Ticks);
            }

            level.Last.OnTrade(last);
            level.Last.LastUpdatedTime = last.Time.Ticks;
        }

        private void OnNewQuote(Symbol symbol, Quote quote)
        {
            if (!CanCalculate)
            {
                return;
            }

            // Rounds quote prices the same way as trades, so they hit the same dictionary keys.
            var ask = dataModel.UseCustomTickSize ? CurrentSymbol.RoundPriceToTickSize(quote.Ask, dataModel.CustomTickSize) : CurrentSymbol.RoundPriceToTickSize(quote.Ask);
            var bid = dataModel.UseCustomTickSize ? CurrentSymbol.RoundPriceToTickSize(quote.Bid, dataModel.CustomTickSize) : CurrentSymbol.RoundPriceToTickSize(quote.Bid);
            if (resetLastCumulatedTradeSizeEnabled)
            {
                UpdatePassedLevels(lastAsk, ask, quote.Time, RecentCumulativeLevelType.Ask);
                UpdatePassedLevels(lastBid, bid, quote.Time, RecentCumulativeLevelType.Bid);
            }

            // Stored even when the passed-level check is off, so turning it back on compares
            // against the latest quote.
            lastAsk = ask;
            lastBid = bid;
        }

        private void OnCustomTickSizeChanged()
        {
            낣();
        }

        private void OnResetTriggered(너.IResetter resetter)
        {
            // Clears ask and bid volume on every level; Last is left as it is.
            낿(RecentCumulativeLevelType.Ask | RecentCumulativeLevelType.Bid);
        }

        public override void Dispose()
        {
            if (currentSymbol != null)
            {
                Unsubscribe(currentSymbol);
            }

            if (dataModel != null)
            {
                dataModel.CustomTickSizeChanged -= OnCustomTickSizeChanged;
            }

            if (activeResetter != null)
            {
                activeResetter.낒(OnResetTriggered);
            }

            timeResetter?.Dispose();
            secondaryResetter?.Dispose();
            symbolResetter?.Dispose();
            // Clears last, after all handlers are detached, so no event can refill the levels
            // afterwards.
            낣();
        }

        protected override void 낿(bool canCalculate)
        {
            // Clears only when availability actually changes, in either direction.
            if (canCalculate != CanCalculate)
            {
                낣();
            }
        }

        /// <summary>
        /// Walks the price levels one tick at a time from the previous quote price to the current
        /// one, including the current price but not the previous one.
        /// </summary>
        private void UpdatePassedLevels(double previousPrice, double currentPrice, DateTime time, RecentCumulativeLevelType levelType)
        {
            // Only a single Ask or Bid flag is handled; a previous price of 0 or NaN (no earlier
            // quote) stops here.
            if ((levelType != RecentCumulativeLevelType.Ask && levelType != RecentCumulativeLevelType.Bid) || previousPrice.IsNanOrDefault())
            {
                return;
            }

            if (previousPrice != currentPrice)
            {
                // The level the quote just left gets its side stamped with the quote time, so its
                // idle time is measured from when the quote moved away.
                if (levels.TryGetValue(previousPrice, out var previousLevel))
                {
                    (levelType == RecentCumulativeLevelType.Ask ? previousLevel.Ask : previousLevel.Bid).LastUpdatedTime = time.Ticks;
                }

                // The tick distance is made positive; e.g. previous ask 100.00, current 100.03,
                // tick 0.01 gives 3 steps.
                var ticksCount = dataModel.UseCustomTickSize ? (int)Math.Abs(너.TickOffsets.CountTicks(CurrentSymbol, previousPrice, (decimal)Math.Abs(previousPrice - currentPrice), false, dataModel.CustomTickSize)) : (int)Math.Abs(CurrentSymbol.CalculateTicks(previousPrice, currentPrice));
                var tickSize = dataModel.UseCustomTickSize ? dataModel.CustomTickSize : CurrentSymbol.TickSize;
                // Signed step, so the walk runs downward when the price falls; in the example it
                // is +0.01, visiting 100.01, 100.02 and 100.03.
                var step = currentPrice > previousPrice ? tickSize : tickSize * -1;
                for (var i = 1; i <= ticksCount; i++)
                {
                    // Going through decimal rounds the double to at most 15 significant digits,
                    // which trims sums like 100.00 + 0.03 back to the rounded key the handlers
                    // store.
                    var price = (double)(decimal)(previousPrice + step * i);
                    var isNew = false;
                    if (!levels.TryGetValue(price, out var level))
                    {
                        levels[price] = level = new PreparedValues();
                        isNew = true;
                    }

                    var sideLevel = levelType == RecentCumulativeLevelType.Ask ? level.Ask : level.Bid;
                    // An existing side idle for at least the delay, e.g. 30,000,000 ticks since
                    // its last update against 25,000,000 for 2.5 s, is restarted; a side updated
                    // more recently is left untouched.
                    if (!isNew && time.Ticks - sideLevel.LastUpdatedTime >= resetLastCumulatedTradeSizeDelayTicks)
                    {
                        sideLevel.Reset(time.Ticks);
                    }
                    else if (isNew)
                    {
                        // New levels only get a start time, so they cannot be restarted until the
                        // delay has passed.
                        sideLevel.LastUpdatedTime = time.Ticks;
                    }
                }
            }
        }

        public double 낒(RecentCumulativeLevelType levelType)
        {
            var values = levels.Values;

            // Summed in decimal to limit floating-point build-up over many levels; combined flags
            // such as Ask | Bid match no arm and return NaN.
            return levelType switch
            {
                RecentCumulativeLevelType.Ask => (double)values.Sum(x => (decimal)x.Ask.Cumulative),
                RecentCumulativeLevelType.Bid => (double)values.Sum(x => (decimal)x.Bid.Cumulative),
                RecentCumulativeLevelType.Last => (double)values.Sum(x => (decimal)x.Last.Cumulative),
                _ => double.NaN
            };
        }
    }

    /// <summary>
    /// Fires Triggered once a tick timestamp is at least TimeDelay seconds after the last trigger,
    /// then starts a new window from the current UTC time.
    /// </summary>
    internal class TimeResetter : 너.IResetter, IDisposable, ICustomizable
    {
        private double timeDelay;
        private long timeDelayTicks;
        private DateTime lastTriggeredTime;

        private event Action<너.IResetter> Triggered;

        internal double TimeDelay
        {
            get => timeDelay;
            set
            {
                timeDelay = value;
                // Seconds to DateTime ticks; the default 300 becomes 3,000,000,000.
                timeDelayTicks = (long)(value * 10000000);
            }
        }

        internal DateTime LastTriggeredTime
        {
            get => lastTriggeredTime;
            set => lastTriggeredTime = value;
        }

        public void 낿(Action<너.IResetter> handler)
        {
            Triggered += handler;
        }

        public void 낒(Action<너.IResetter> handler)
        {
            Triggered -= handler;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();
                var delayItem = new SettingItemDouble(g.qf.냯냞(), TimeDelay, 30)
                {
                    Minimum = 0,
                    Increment = 0.01,
                    DecimalPlaces = 2,
                    Text = loc._(g.qf.냯냼(), null, g.qf.냯넎())
                };
                settings.Add(delayItem);
                return settings;
            }
            set
            {
                if (value.GetItemByName(g.qf.냯냞()) is SettingItemDouble delayItem)
                {
                    TimeDelay = (double)delayItem.Value;
                }
            }
        }

        public TimeResetter()
        {
            TimeDelay = 300;
        }

        public void 낿(Last last)
        {
            낿(last.Time.Ticks);
        }

        public void 낿(long ticks)
        {
            // The first call starts the window at the current UTC time rather than at the passed
            // timestamp.
            if (LastTriggeredTime == default)
            {
                LastTriggeredTime = Core.Instance.TimeUtils.DateTimeUtcNow;
            }

            // The comparison uses the passed ticks, but the new window starts from the UTC clock
            // through 낒, not from those ticks.
            if (ticks - LastTriggeredTime.Ticks >= timeDelayTicks)
            {
                Triggered?.Invoke(this);
                낒();
            }
        }

        /// <summary>
        /// No resources are held; subscribers are removed through 낒(handler), not here.
        /// </summary>
        public void Dispose() { }

        /// <summary>
        /// Restarts the window; RecentCumulativeLevelsCalculator calls this when it clears levels
        /// or selects this resetter.
        /// </summary>
        public void 낒()
        {
            LastTriggeredTime = Core.Instance.TimeUtils.DateTimeUtcNow;
        }
    }
}
