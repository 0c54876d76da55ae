/*
 * Tracks, per price, how bid and ask sizes change as DOM items arrive. For each side it keeps the
 * last size, the latest change, a change count and a running total. A selected resetter triggers a
 * full reset of these values: the time resetter is polled through CheckTimeReset, and the other
 * resetters are fed each new last trade of the current symbol. Changing the symbol, the custom
 * tick size or the CanCalculate state clears every level. Settings combine a reset-type selector,
 * each resetter's own settings (shown only when its option is chosen) and the base
 * always-calculate flag.
 */
namespace 난
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
    using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;

    /// <summary>
    /// Calculates the increase and decrease of the liquidity per price level
    /// </summary>
    internal class LiquidityChangesCalculator : 너.LiquidityCalculatorBase
    {
        private readonly DOMDataModelBase domDataModel;
        private readonly TimeResetter firstResetter;
        private readonly TradesCountResetter secondResetter;
        private readonly TradingDayResetter thirdResetter;
        /// <summary>
        /// Keyed by price and built as a ConcurrentDictionary. It is null while the base
        /// constructor runs, which is why Clear uses null-conditional access.
        /// </summary>
        private readonly IDictionary<double, 너.LiquidityLevel> levels;

        private Symbol currentSymbol;
        private 너.ResetType resetType;
        private 너.IResetter activeResetter;

        public override Symbol CurrentSymbol
        {
            get => currentSymbol;
            set
            {
                // Levels are dropped before the switch, so no sizes from the previous symbol
                // survive into the new one.
                Clear();

                if (currentSymbol != null)
                {
                    Unsubscribe(currentSymbol);
                }

                currentSymbol = value;

                if (currentSymbol != null)
                {
                    Subscribe(currentSymbol);
                }

                // The trading-day resetter receives the symbol whatever reset type is active.
                thirdResetter.CurrentSymbol = value;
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
                    activeResetter.낒(OnResetterTriggered);
                }

                // None, or any unlisted value, leaves no active resetter, so new last trades reach
                // no resetter.
                switch (value)
                {
                    case 너.ResetType.ByTime:
                        activeResetter = firstResetter;
                        break;
                    case 너.ResetType.ByTradesCount:
                        activeResetter = secondResetter;
                        break;
                    case 너.ResetType.ByTradingDay:
                        activeResetter = thirdResetter;
                        break;
                    default:
                        activeResetter = null;
                        break;
                }

                if (activeResetter != null)
                {
                    activeResetter.낒();
                    activeResetter.낿(OnResetterTriggered);
                }
            }
        }

        public LiquidityChangesCalculator(DOMDataModelBase domDataModel)
        {
            this.domDataModel = domDataModel;
            levels = new ConcurrentDictionary<double, 너.LiquidityLevel>();
            firstResetter = new TimeResetter();
            secondResetter = new TradesCountResetter();
            thirdResetter = new TradingDayResetter();
            // At this point activeResetter is still null, so no earlier resetter is handed the
            // handler; the switch then leaves it null.
            ResetType = 너.ResetType.None;
            this.domDataModel.CustomTickSizeChanged += DomDataModelOnCustomTickSizeChanged;
        }

        /// <summary>
        /// A level is created for any price, even for items that are neither bid nor ask, before
        /// the type check returns. Example on one side: sizes 5, 3, 3, 0, 4 give changes 5 and -2,
        /// then nothing for the repeated 3, then -5, then 4 (treated as a first size since the
        /// previous size is 0). That leaves a count of 4 and a cumulative value of 4.
        /// </summary>
        internal void Update(ScalperDataItemBase item)
        {
            if (!CanCalculate)
            {
                return;
            }

            if (!levels.TryGetValue(item.Price, out 너.LiquidityLevel level))
            {
                levels[item.Price] = level = new 너.LiquidityLevel();
            }

            if (item.Type != ScalperDataItemType.Bid && item.Type != ScalperDataItemType.Ask)
            {
                return;
            }

            너.LiquiditySideChanges side = item.Type == ScalperDataItemType.Ask ? level.Ask : level.Bid;
            if (side.PrevSize != item.Size)
            {
                // The first size after a zero or new side counts entirely as added liquidity.
                if (side.PrevSize != 0d)
                {
                    side.ChangeSize = item.Size - side.PrevSize;
                }
                else
                {
                    side.ChangeSize = item.Size;
                }

                side.PrevSize = item.Size;
                side.LiquidityChangesCount++;
                side.Cumulative += side.ChangeSize;
            }
        }

        internal bool TryGetLevel(double price, out 너.LiquidityLevel level)
        {
            return levels.TryGetValue(price, out level);
        }

        internal void Clear()
        {
            levels?.Clear();
            activeResetter?.낒();
        }

        /// <summary>
        /// The three flags choose which of the three per-side reset calls run, and dataType chooses
        /// the sides; BidAsk covers both. Nothing happens when calculation is off or no flag is
        /// set.
        /// </summary>
        internal void ResetValues(bool resetFirst, bool resetSecond, bool resetThird, ScalperLiquidityChangesDataType dataType)
        {
            if (!CanCalculate)
            {
                return;
            }

            if (!resetFirst && !resetSecond && !resetThird)
            {
                return;
            }

            bool includeAsk = dataType == ScalperLiquidityChangesDataType.Ask || dataType == ScalperLiquidityChangesDataType.BidAsk;
            bool includeBid = dataType == ScalperLiquidityChangesDataType.Bid || dataType == ScalperLiquidityChangesDataType.BidAsk;

            // ToArray takes a snapshot, so levels added by concurrent Update calls do not disturb
            // this loop.
            foreach (너.LiquidityLevel level in levels.Values.ToArray())
            {
                if (level == null)
                {
                    continue;
                }

                if (resetFirst)
                {
                    if (includeAsk)
                    {
                        level.Ask.낭();
                    }

                    if (includeBid)
                    {
                        level.Bid.낭();
                    }
                }

                if (resetSecond)
                {
                    if (includeAsk)
                    {
                        level.Ask.낒();
                    }

                    if (includeBid)
                    {
                        level.Bid.낒();
                    }
                }

                if (resetThird)
                {
                    if (includeAsk)
                    {
                        level.Ask.낿();
                    }

                    if (includeBid)
                    {
                        level.Bid.낿();
                    }
                }
            }
        }

        /// <summary>
        /// Must be polled by the caller, because the time resetter is not fed by trades; it
        /// receives the current UTC time as ticks.
        /// </summary>
        internal void CheckTimeReset()
        {
            if (!CanCalculate)
            {
                return;
            }

            if (ResetType == 너.ResetType.ByTime)
            {
                firstResetter.낿(Core.Instance.TimeUtils.DateTimeUtcNow.Ticks);
            }
        }

        /// <summary>
        /// Returns the live values collection, not a copy.
        /// </summary>
        internal IEnumerable<너.LiquidityLevel> GetLevels()
        {
            return levels.Values;
        }

        protected override void OnCanCalculateChanged(bool previousCanCalculate)
        {
            // A flag change that leaves CanCalculate unchanged keeps the data. This also runs from
            // the base constructor, where false becomes true and Clear runs on unassigned fields.
            if (previousCanCalculate != CanCalculate)
            {
                Clear();
            }
        }

        /// <summary>
        /// Sort indexes order the page as selector (20), resetter groups (30) and base items (50)
        /// under one separator group. The select values 0 to 3 are what the setter casts back to
        /// ResetType.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();

                var separatorGroup = new SettingItemSeparatorGroup(loc._(g.qf.냯납(), null, g.qf.냯낷()), 40);
                var noneItem = new SelectItem(loc._(너.ResetType.None.GetDescription(), null, g.qf.냯낷()), 0);
                var firstItem = new SelectItem(loc._(너.ResetType.ByTime.GetDescription(), null, g.qf.냯낷()), 1);
                var secondItem = new SelectItem(loc._(너.ResetType.ByTradesCount.GetDescription(), null, g.qf.냯낷()), 2);
                var thirdItem = new SelectItem(loc._(너.ResetType.ByTradingDay.GetDescription(), null, g.qf.냯낷()), 3);

                var resetTypeSelector = new SettingItemSelectorLocalized(
                    g.qf.냯냂(),
                    new SelectItem(g.qf.냐(), (int)ResetType),
                    new List<SelectItem> { noneItem, firstItem, secondItem, thirdItem },
                    20)
                {
                    Text = loc._(g.qf.냯낤(), null, g.qf.냯낷()),
                    SeparatorGroup = separatorGroup
                };
                settings.Add(resetTypeSelector);

                List<SettingItem> firstSettings = firstResetter.Settings.ToList();
                firstSettings.ForEach(item => ApplyResetterLayout(item, separatorGroup, firstItem));
                settings.Add(new SettingItemGroup(g.qf.냯냭(), firstSettings, 0));

                List<SettingItem> secondSettings = secondResetter.Settings.ToList();
                secondSettings.ForEach(item => ApplyResetterLayout(item, separatorGroup, secondItem));
                settings.Add(new SettingItemGroup(g.qf.냯너(), secondSettings, 0));

                List<SettingItem> thirdSettings = thirdResetter.Settings.ToList();
                thirdSettings.ForEach(item => ApplyResetterLayout(item, separatorGroup, thirdItem));
                settings.Add(new SettingItemGroup(g.qf.냯난(), thirdSettings, 0));

                // Base items are re-tagged so they appear after the resetter groups in the same
                // section.
                IList<SettingItem> baseSettings = base.Settings;
                foreach (SettingItem item in baseSettings)
                {
                    item.SortIndex = 50;
                    item.SeparatorGroup = separatorGroup;
                }

                settings.AddRange(baseSettings);
                return settings;
            }
            set
            {
                // ResetType is applied before the resetter groups and the base flag; each group is
                // assigned only when its key exists and holds a settings list.
                var holder = new SettingsHolder(value);

                if (holder.TryGetValue(g.qf.냯냂(), out SettingItem item) && item.Value is SelectItem selectItem)
                {
                    ResetType = (너.ResetType)selectItem.Value;
                }

                if (holder.TryGetValue(g.qf.냯냭(), out item) && item.Value is IList<SettingItem> firstSettings)
                {
                    firstResetter.Settings = firstSettings;
                }

                if (holder.TryGetValue(g.qf.냯너(), out item) && item.Value is IList<SettingItem> secondSettings)
                {
                    secondResetter.Settings = secondSettings;
                }

                if (holder.TryGetValue(g.qf.냯난(), out item) && item.Value is IList<SettingItem> thirdSettings)
                {
                    thirdResetter.Settings = thirdSettings;
                }

                base.Settings = value;
            }
        }

        private static void ApplyResetterLayout(SettingItem item, SettingItemSeparatorGroup separatorGroup, SelectItem visibleFor)
        {
            item.SeparatorGroup = separatorGroup;
            item.SortIndex = 30;
            // Ties the item's visibility to the reset-type selector having the given option
            // chosen.
            item.Relation = new SettingItemRelationVisibility(g.qf.냯냂(), new object[] { visibleFor });
        }

        private void Subscribe(Symbol symbol)
        {
            if (symbol == null)
            {
                return;
            }

            symbol.NewLast += SymbolOnNewLast;
        }

        private void Unsubscribe(Symbol symbol)
        {
            if (symbol == null)
            {
                return;
            }

            symbol.NewLast -= SymbolOnNewLast;
        }

        private void SymbolOnNewLast(Symbol symbol, Last last)
        {
            if (!CanCalculate)
            {
                return;
            }

            // The time resetter is skipped here because CheckTimeReset drives it with the clock.
            if (ResetType != 너.ResetType.ByTime)
            {
                activeResetter?.낿(last);
            }
        }

        /// <summary>
        /// Whichever resetter fires, all three value kinds are reset on both sides.
        /// </summary>
        private void OnResetterTriggered(너.IResetter resetter)
        {
            ResetValues(true, true, true, ScalperLiquidityChangesDataType.BidAsk);
        }

        private void DomDataModelOnCustomTickSizeChanged()
        {
            // Every per-price level is discarded when the custom tick size changes.
            Clear();
        }

        public override void Dispose()
        {
            // Event handlers are detached before the resetters are disposed and the levels are
            // cleared.
            if (currentSymbol != null)
            {
                Unsubscribe(currentSymbol);
            }

            if (domDataModel != null)
            {
                domDataModel.CustomTickSizeChanged -= DomDataModelOnCustomTickSizeChanged;
            }

            if (activeResetter != null)
            {
                activeResetter.낒(OnResetterTriggered);
            }

            firstResetter?.Dispose();
            secondResetter?.Dispose();
            thirdResetter?.Dispose();
            Clear();
        }
    }
}
