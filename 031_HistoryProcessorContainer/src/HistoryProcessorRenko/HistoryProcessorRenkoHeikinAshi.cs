/*
 * Builds Renko bricks from one price per source item, using the same session-aware walk as the
 * high/low processor but without a previous item. ProcessHistory seeds CurrentRenkoBar from the
 * first usable item and passes later ones to BuildHistory. BuildHistory adds up bricks while the
 * price reaches the upper threshold, then down bricks while it reaches the lower one. Items that
 * form no brick widen the current bar and copy their open interest and funding rate onto it.
 * HandleUpdatedHistoryItem reshapes that open bar for live updates using the same thresholds.
 */
using TradingPlatform.BusinessLayer;
using HistoryProcessorChecks;
using HistoryProcessorRenko.Extensions;
using IHistoryItem = TradingPlatform.BusinessLayer.IHistoryItem;

namespace HistoryProcessorRenko
{
    internal class HistoryProcessorRenkoHeikinAshi : HistoryProcessorRenkoBase
    {
        public HistoryProcessorRenkoHeikinAshi(bool buildCurrentBar)
            : base(buildCurrentBar)
        {
        }

        public override IList<IHistoryItem> ProcessHistory(IList<IHistoryItem> history, int historyPeriod)
        {
            var newHistory = new List<IHistoryItem>();
            var isFirstBar = false;

            for (var i = 0; i < history.Count; i++)
            {
                BaseItem = history[i];

                // The last item is skipped unless IsSessionStarted accepts it.
                if (i == history.Count - 1 && !IsSessionStarted(BaseItem))
                    continue;

                if (CurrentRenkoBar == null)
                {
                    GetOHLCFromItem(BaseItem, out var price, out var high, out var low, out var openInterest, out var fundingRate);
                    CalculateBarPrices(price, high, low, BaseItem.TicksLeft, openInterest, fundingRate);
                    // Unlike the high/low processor, a seed counts as first only at index 0.
                    isFirstBar = i == 0;
                    // The seeding item is consumed, so the inner loop starts at the following
                    // item.
                    i++;
                }


                while (i < history.Count)
                {
                    BaseItem = history[i];

                    if (i == history.Count - 1 && !IsSessionStarted(BaseItem))
                        break;

                    if (IsSessionStartedFunc(CurrentRenkoBar!.TicksLeft, BaseItem.TicksLeft))
                    {
                        if (!BuildCurrentBar)
                            newHistory.Add(CurrentRenkoBar);

                        CurrentRenkoBar!.SetIsTemporaryBar(false);
                        CurrentRenkoBar = null;
                        // Stepping back makes the outer loop revisit this item so it seeds the new
                        // session's bar.
                        i--;
                        break;
                    }

                    var internalBuildHistory = BuildHistory();

                    if (internalBuildHistory.Count > 0)
                    {
                        newHistory.AddRange(internalBuildHistory);
                        FillBaseItem();
                        break;
                    }
                    i++;
                }
            }

            if (history.Any())
                BaseItem = history.LastOrDefault();

            if (BaseItem != null)
            {
                CalculateBarPrices(BaseItem);

                if (BuildCurrentBar)
                    SetCurrentBar(newHistory, !isFirstBar);
            }

            return newHistory;
        }

        protected override IList<IHistoryItem> BuildHistory()
        {
            var newHistory = new List<IHistoryItem>();
            GetOHLCFromItem(BaseItem, out var price, out var high, out var low, out var openInterest, out var fundingRate);

            // Up bricks are checked before down bricks, so an item that produces up bricks can
            // also reverse within the same call.
            while (price >= BrickSize.CalculatePrice(
                       Math.Max(_baseItemBar.Open, _baseItemBar.Close), _isFirstBar
                           ? BrickCountValue
                           : BrickCountValue - BrickSizeValue(Trend.Up)))
            {
                CalculateBar(newHistory, Trend.Up);
            }

            while (price <= BrickSize.CalculatePrice(Math.Min(_baseItemBar.Open, _baseItemBar.Close),
                       -(_isFirstBar
                           ? BrickCountValue
                           : BrickCountValue - BrickSizeValue(Trend.Down))))
            {
                CalculateBar(newHistory, Trend.Down);
            }

            // Session extremes are updated after brick building and track the single price, not
            // the item's high and low.
            if (HighLowVisibility)
            {
                SessionHigh = Math.Max(price, SessionHigh);
                SessionLow = Math.Min(price, SessionLow);

                if (BuildCurrentBar)
                {
                    CurrentBarRealHigh = Math.Max(CurrentBarRealHigh, price);
                    CurrentBarRealLow = Math.Min(CurrentBarRealLow, price);
                }
            }

            // Open interest and funding rate reach the current bar only when no brick formed.
            if (newHistory.Count == 0)
            {
                CurrentRenkoBar!.High = Math.Max(CurrentRenkoBar.High, price);
                CurrentRenkoBar!.Low = Math.Min(CurrentRenkoBar.Low, price);
                CurrentRenkoBar!.TicksRight = Math.Max(CurrentRenkoBar.TicksRight, BaseItem.TicksRight);

                CurrentRenkoBar.OpenInterest = openInterest;
                CurrentRenkoBar.FundingRate = fundingRate;
            }

            // With wicks shown, the item's high and low are passed on for the brick's wick.
            if (ShowWicks)
                CalculateBar(newHistory, high, low);
            else
                CalculateBar(newHistory);


            return newHistory;
        }

        /// <summary>
        /// Up and down trends derive open and close from _baseItemBar's body, as in the high/low
        /// processor. The Unknown case from HandleUpdatedHistoryItem leaves open and close at zero
        /// and copies the current bar's range.
        /// </summary>
        protected override void CalculateBarPrices(out double open, out double high, out double low, out double close, Trend forceTrend)
        {
            open = 0;
            close = 0;

            switch (forceTrend)
            {
                case Trend.Up:
                    open = BrickSize.CalculatePrice(Math.Max(_baseItemBar.Open, _baseItemBar.Close),
                        _isFirstBar ? 0 : -BrickSizeValue(forceTrend));
                    close = BrickSize.CalculatePrice(open, BrickCountValue);

                    high = close;
                    low = HighLowVisibility ? Math.Min(open, CurrentRenkoBar!.Low) : open;

                    break;
                case Trend.Down:
                    open = BrickSize.CalculatePrice(Math.Min(_baseItemBar.Open, _baseItemBar.Close),
                        _isFirstBar ? 0 : BrickSizeValue(forceTrend));
                    close = BrickSize.CalculatePrice(open, -BrickCountValue);

                    high = HighLowVisibility ? Math.Max(open, CurrentRenkoBar!.High) : open;
                    low = close;
                    break;
                default:
                    high = CurrentRenkoBar!.High;
                    low = CurrentRenkoBar.Low;
                    break;
            }

            // Every call clears _isFirstBar, including the Unknown case used for live updates.
            _isFirstBar = false;
        }

        public override IHistoryItem? HandleUpdatedHistoryItem(IHistoryItem updatedBar)
        {
            if (CurrentRenkoBar == null || _baseItemBar == null)
                return null;

            var renkoBar = CurrentRenkoBar;
            GetOHLCFromItem(updatedBar, out var price, out _, out _, out var openInterest, out var fundingRate);
            var trend = Trend.Unknown;

            // The Down test runs second, so it overrides Up if both thresholds are crossed.
            if (price > BrickSize.CalculatePrice(Math.Max(_baseItemBar.Open, _baseItemBar.Close), -BrickSizeValue(Trend.Up)))
                trend = Trend.Up;

            if (price < BrickSize.CalculatePrice(Math.Min(_baseItemBar.Open, _baseItemBar.Close), BrickSizeValue(Trend.Down)))
                trend = Trend.Down;

            // Only the computed open is used here, and only when a trend was found.
            CalculateBarPrices(out var transformedOpen, out _, out _, out _, trend);

            if (trend == Trend.Unknown)
                renkoBar.Open = price;
            else
                renkoBar.Open = transformedOpen;

            if (HighLowVisibility)
            {
                var realHigh = Math.Max(renkoBar.Open, price);
                var realLow = Math.Min(renkoBar.Open, price);

                // Real extremes only grow, so repeated updates keep the widest range seen.
                CurrentBarRealHigh = Math.Max(realHigh, Math.Max(CurrentBarRealHigh, price));
                CurrentBarRealLow = Math.Min(realLow, Math.Min(CurrentBarRealLow, price));

                renkoBar.High = CurrentBarRealHigh;
                renkoBar.Low = CurrentBarRealLow;
            }
            else
            {
                renkoBar.High = Math.Max(renkoBar.Open, price);
                renkoBar.Low = Math.Min(renkoBar.Open, price);
            }

            renkoBar.Close = price;
            renkoBar.OpenInterest = openInterest;
            renkoBar.FundingRate = fundingRate;

            return renkoBar;
        }
    }
}
