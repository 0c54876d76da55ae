/*
 * Builds Renko bricks from the high and low of each source item, or from one price chosen by
 * history type when wicks are shown. ProcessHistory seeds CurrentRenkoBar from the first usable
 * item. It then feeds each later item, together with the item before it, to BuildHistory until
 * bricks form or a new session starts. BuildHistory compares the sum of high and low with the
 * previous item's sum to choose which side is tested first. State shared with the base class
 * (BaseItem, CurrentRenkoBar, _baseItemBar, _isFirstBar) carries over between calls and into
 * HandleUpdatedHistoryItem for live updates.
 */
using TradingPlatform.BusinessLayer;
using HistoryProcessorChecks;
using HistoryProcessorRenko.Extensions;
using IHistoryItem = TradingPlatform.BusinessLayer.IHistoryItem;

namespace HistoryProcessorRenko
{
    internal class HistoryProcessorRenkoHL
        : HistoryProcessorRenkoBase
    {
        /// <summary>
        /// Source item preceding BaseItem; BuildHistory and HandleUpdatedHistoryItem do nothing
        /// while it is null.
        /// </summary>
        private IHistoryItem? HLPreviousItem;

        public HistoryProcessorRenkoHL(bool buildCurrentBar)
            : base(buildCurrentBar)
        {
        }

        public override IList<IHistoryItem> ProcessHistory(IList<IHistoryItem> history, int historyPeriod)
        {
            var newHistory = new List<IHistoryItem>();
            var isFirstBar = false;

            // When a bar already exists from an earlier call, item 0 is skipped.
            for (var i = (CurrentRenkoBar != null)  ? 1 : 0; i < history.Count; i++)
            {
                BaseItem = history[i];

                // The last item is skipped unless IsSessionStarted accepts it.
                if (i == history.Count - 1 && !IsSessionStarted(BaseItem))
                    continue;

                if (CurrentRenkoBar == null)
                {
                    GetOHLCFromItem(BaseItem, out var high, out var low, out var volume, out var openInterest);
                    CalculateBarPrices(high, low, volume, BaseItem.TicksLeft, openInterest, double.NaN);
                    isFirstBar = true;
                    // The seeding item is consumed, so the inner loop starts at the next one and
                    // history[i - 1] is always valid there.
                    i++;
                }


                while (i < history.Count)
                {
                    BaseItem = history[i];
                    HLPreviousItem = history[i - 1];

                    if (i == history.Count - 1 && !IsSessionStarted(BaseItem))
                        break;

                    if (IsSessionStartedFunc(CurrentRenkoBar!.TicksLeft, BaseItem.TicksLeft))
                    {
                        // Without a live current bar, the unfinished bar is emitted as history
                        // when the session changes.
                        if (!BuildCurrentBar)
                            newHistory.Add(CurrentRenkoBar);

                        CurrentRenkoBar!.SetIsTemporaryBar(false);
                        CurrentRenkoBar = null;
                        // Stepping back lets the outer loop's increment revisit this item, which
                        // then seeds a new bar for the new session.
                        i--;
                        break;
                    }

                    var internalBuildHistory = BuildHistory();

                    if (internalBuildHistory.Count > 0)
                    {
                        newHistory.AddRange(internalBuildHistory);
                        FillBaseItem();
                        // After bricks form, the outer loop continues from the next item.
                        break;
                    }
                    i++;
                }
            }

            // The last item is used for the final price calculation even if it was skipped above.
            if (history.Any())
                BaseItem = history.LastOrDefault();

            if (BaseItem != null)
            {
                CalculateBarPrices(BaseItem);

                // isFirstBar is true whenever a bar was seeded during this call, not only at index
                // 0.
                if (BuildCurrentBar)
                    SetCurrentBar(newHistory, !isFirstBar);
            }

            return newHistory;
        }

        protected override IList<IHistoryItem> BuildHistory()
        {
            var newHistory = new List<IHistoryItem>();

            // For example, on the first update there is no previous item, so nothing is built.
            if (BaseItem == null || HLPreviousItem == null)
                return newHistory;

            GetOHLCFromItem(BaseItem, out var high, out var low, out var volume, out var openInterest);
            GetOHLCFromItem(HLPreviousItem, out var pHigh, out var pLow, out var pVolume, out var pOpenInterest);

          
            if (HighLowVisibility)
            {
                SessionHigh = Math.Max(high, SessionHigh);
                SessionLow = Math.Min(low, SessionLow);

                if (BuildCurrentBar)
                {
                    CurrentBarRealHigh = Math.Max(CurrentBarRealHigh, high);
                    CurrentBarRealLow = Math.Min(CurrentBarRealLow, low);
                }
            }

            // Compares midpoints as sums: high 10, low 8 against previous 9 and 7 gives 18 > 16,
            // side 1, so the low is tested for down bricks before the high is tested for up
            // bricks.
            int sideCondition = (high + low > pHigh + pLow) ? 1 : 2;

            if (sideCondition == 1)
            {
                CalculateBuyBrick(newHistory, low);
                CalculateSellBrick(newHistory, high);
            }

            if (sideCondition == 2)
            {
                CalculateSellBrick(newHistory, high);
                CalculateBuyBrick(newHistory, low);
            }

            // With no brick formed, the current bar only widens its range and extends its right
            // tick.
            if (newHistory.Count == 0)
            {
                CurrentRenkoBar!.Low = Math.Min(CurrentRenkoBar.Low, low);
                CurrentRenkoBar!.High = Math.Max(CurrentRenkoBar.High, high);
                CurrentRenkoBar!.TicksRight = Math.Max(CurrentRenkoBar.TicksRight, BaseItem.TicksRight);
            }

            if (ShowWicks)
                CalculateBar(newHistory, volume, openInterest);
            else
                CalculateBar(newHistory);

            return newHistory;
        }

        public override IList<IHistoryItem> ProcessHistory(HistoryEventArgs e)
        {
            // HLPreviousItem is set to the BaseItem held before the base call, replacing whatever
            // that call left.
            var tempHLPreviousItem = BaseItem;

            var result = base.ProcessHistory(e);

            HLPreviousItem = tempHLPreviousItem;

            return result;
        }

        /// <summary>
        /// For an up brick, open starts at the top of _baseItemBar's body; for a down brick, it
        /// starts at the bottom. Except on the first bar, open is shifted back by one brick size,
        /// and close lies BrickCountValue away in the trend direction.
        /// </summary>
        protected override void CalculateBarPrices(out double open, out double high, out double low, out double close, Trend forceTrend)
        {
            GetOHLCFromItem(BaseItem, out var itemHigh, out var itemLow, out _, out _);

            if (forceTrend == Trend.Up)
            {
                open = BrickSize.CalculatePrice(Math.Max(_baseItemBar.Open, _baseItemBar.Close),
                    _isFirstBar ? 0 : -BrickSizeValue(forceTrend));
                close = BrickSize.CalculatePrice(open, BrickCountValue);

                high = close;
                // With HighLowVisibility, the wick reaches down to the item's low and the current
                // bar's low.
                low = HighLowVisibility ? Math.Min(Math.Min(open, itemLow), CurrentRenkoBar!.Low) : open;
            }
            else
            {
                open = BrickSize.CalculatePrice(Math.Min(_baseItemBar.Open, _baseItemBar.Close),
                    _isFirstBar ? 0 : BrickSizeValue(forceTrend));
                close = BrickSize.CalculatePrice(open, -BrickCountValue);

                high = HighLowVisibility ? Math.Max(Math.Max(open, itemHigh), CurrentRenkoBar!.High) : open;
                low = close;
            }

            // Cleared so only the first brick ever computed skips the brick-size offset.
            _isFirstBar = false;
        }

        public override IHistoryItem? HandleUpdatedHistoryItem(IHistoryItem updatedBar)
        {
            // A previous item is needed here as well, because it decides which side's price drives
            // the update.
            if (CurrentRenkoBar == null || _baseItemBar == null || HLPreviousItem == null)
                return null;

            var renkoBar = CurrentRenkoBar;
            GetOHLCFromItem(updatedBar, out var high, out var low, out _, out _);
            GetOHLCFromItem(HLPreviousItem, out var pHigh, out var pLow, out _, out _);

            // A rising midpoint takes the high as the live price, and any other case takes the
            // low.
            int sideCondition = (high + low > pHigh + pLow) ? 1 : 2;
            var price = sideCondition == 1 ? high : low;

            var maxPrice = Math.Max(_baseItemBar.Open, _baseItemBar.Close);
            var minPrice = Math.Min(_baseItemBar.Open, _baseItemBar.Close);

            // Example: with _baseItemBar open 100 and close 105, price 107 exceeds 105, so open is
            // derived from 105. Price 102 lies inside the body, so open becomes 102.
            if (price > maxPrice)
                renkoBar.Open = BrickSize.CalculatePrice(maxPrice, -BrickSizeValue(Trend.Up));
            else if (price < minPrice)
                renkoBar.Open = BrickSize.CalculatePrice(minPrice, BrickSizeValue(Trend.Down));
            else
                renkoBar.Open = price;

            renkoBar.Close = price;

            if (HighLowVisibility)
            {
                var realHigh = Math.Max(renkoBar.Open, renkoBar.Close);
                var realLow = Math.Min(renkoBar.Open, renkoBar.Close);

                // Real extremes only grow across updates, so the bar keeps the widest range seen.
                CurrentBarRealHigh = Math.Max(realHigh, Math.Max(CurrentBarRealHigh, price));
                CurrentBarRealLow = Math.Min(realLow, Math.Min(CurrentBarRealLow, price));

                renkoBar.High = CurrentBarRealHigh;
                renkoBar.Low = CurrentBarRealLow;
            }
            else
            {
                renkoBar.High = Math.Max(renkoBar.Open, renkoBar.Close);
                renkoBar.Low = Math.Min(renkoBar.Open, renkoBar.Close);
            }

            return renkoBar;
        }

        /// <summary>
        /// Adds down bricks while currentPrice is at or below the threshold under the bottom of
        /// _baseItemBar's body.
        /// </summary>
        void CalculateBuyBrick(IList<IHistoryItem> newHistory, double currentPrice)
        {
            var condition = 0;
            while (currentPrice <= BrickSize.CalculatePrice(Math.Min(_baseItemBar.Open, _baseItemBar.Close),
                     -(_isFirstBar ? BrickCountValue : BrickCountValue - BrickSizeValue(Trend.Down))))
            {
                CalculateBar(newHistory, Trend.Down);
                // From the second brick in one call onward, _baseItemBar's High and Low are reset
                // to its body.
                if (condition >= 1)
                {
                    _baseItemBar.High = Math.Max(_baseItemBar.Open, _baseItemBar.Close);
                    _baseItemBar.Low = Math.Min(_baseItemBar.Open, _baseItemBar.Close);
                }
                condition++;
            }
        }

        /// <summary>
        /// Adds up bricks while currentPrice is at or above the threshold over the top of
        /// _baseItemBar's body, with the same body reset as CalculateBuyBrick.
        /// </summary>
        void CalculateSellBrick(IList<IHistoryItem> newHistory, double currentPrice)
        {
            var condition = 0;
            while (currentPrice >= BrickSize.CalculatePrice(
                       Math.Max(_baseItemBar.Open, _baseItemBar.Close), _isFirstBar
                           ? BrickCountValue
                           : BrickCountValue - BrickSizeValue(Trend.Up)))
            {
                CalculateBar(newHistory, Trend.Up);
                if(condition >= 1)
                {
                    _baseItemBar.High = Math.Max(_baseItemBar.Open, _baseItemBar.Close);
                    _baseItemBar.Low = Math.Min(_baseItemBar.Open, _baseItemBar.Close);
                }
                condition++;
            }
        }

        private void GetOHLCFromItem(IHistoryItem item, out double high, out double low, out double volume, out double openInterest)
        {
            volume = 0;
            openInterest = 0;

            // With wicks shown, high and low collapse to one price chosen by OriginalHistoryType.
            // BidAsk uses the mid price and summed sizes, only Last supplies open interest, and
            // Mark supplies no volume.
            if (ShowWicks)
            {
                var price = double.NaN;

                switch (OriginalHistoryType)
                {
                    case HistoryType.Bid:
                        price = item[PriceType.Bid];
                        volume = item[PriceType.BidSize];
                        break;
                    case HistoryType.Ask:
                        price = item[PriceType.Ask];
                        volume = item[PriceType.AskSize];
                        break;
                    case HistoryType.BidAsk:
                        price = (item[PriceType.Bid] + item[PriceType.Ask]) / 2;
                        volume = item[PriceType.BidSize] + item[PriceType.AskSize];
                        break;
                    case HistoryType.Last:
                        price = item[PriceType.Last];
                        volume = item[PriceType.Volume];
                        openInterest = item[PriceType.OpenInterest];
                        break;
                    case HistoryType.Mark:
                        price = item[PriceType.Mark];
                        break;
                }

                // Any other history type leaves high and low as NaN.
                high = low = price;
                return;
            }

            // Without wicks, the item's own bar high, low, volume and open interest are used.
            high = item[PriceType.High];
            low = item[PriceType.Low];
            volume = item[PriceType.Volume];
            openInterest = item[PriceType.OpenInterest];
        }
    }
}
