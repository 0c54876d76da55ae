/*
 * Builds points-and-figures columns from a lower-level history processor. Initialize derives a
 * tick, tick-bar or time aggregation from the request and subscribes to the processor created for
 * it. AggregateHistory turns loaded base items into columns, and the base processor's events drive
 * the same logic for live data, with a base item processed only once a newer one follows it.
 * ProcessItem feeds one or two prices per item to ProcessPrice, which grows the first column until
 * the reversal threshold is met and then hands off to ProcessDirectionalMove. Results are pairs of
 * a new column and an updated column, either of which may be null.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Common;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace HistoryProcessorPointsAndFigures
{
    //version: 1.147.11
    public class HistoryProcessorPointsAndFigures : HistoryProcessor
    {
        /// <summary>
        /// Default aggregation: one-minute base bars on last prices, with the numeric parameters 5
        /// and 3 and the Close style.
        /// </summary>
        public static HistoryAggregation GetInfo()
        {
            return new HistoryAggregationPointsAndFigures(Period.MIN1, HistoryType.Last, 5, 3, PointsAndFiguresStyle.Close);
        }

        /// <summary>
        /// Runs once before the type is first used, terminating the process if either the Core
        /// assembly or this assembly fails the signature check or if their product and version
        /// differ.
        /// </summary>
        static HistoryProcessorPointsAndFigures()
        {
            Common.SignatureVerifier.EnsureValid(typeof(Core).Assembly.Location);
            Common.SignatureVerifier.EnsureValid(typeof(HistoryProcessorPointsAndFigures).Assembly.Location);
            Common.AssemblyConsistencyCheck.EnsureMatching(typeof(Core).Assembly, typeof(HistoryProcessorPointsAndFigures).Assembly);
        }

        private IHistoryProcessor _baseProcessor;
        /// <summary>
        /// Column under construction: null before the first price and after a reset.
        /// </summary>
        private HistoryItemBar _currentBar;
        /// <summary>
        /// Most recent base item, kept back from processing because the base processor may still
        /// update it.
        /// </summary>
        private IHistoryItem _lastBaseItem;
        private Symbol _symbol;
        private HistoryAggregationPointsAndFigures _aggregation;
        private HistoryType _historyType;
        /// <summary>
        /// Null until the first column has moved BoxSize * Reversal ticks; afterwards it holds the
        /// direction of _currentBar.
        /// </summary>
        private ColumnDirection? _direction;
        /// <summary>
        /// Last column of a partial load, withheld from the result and put back at the start of the
        /// next AggregateHistory call so later updates can replace it.
        /// </summary>
        private IHistoryItem _pendingItem;

        public override SubscribeQuoteType? GetSubscribeQuoteType => this._baseProcessor.GetSubscribeQuoteType;

        public HistoryProcessorPointsAndFigures()
        {
            this.IsResetOnDayOpeningAllowed = true;
        }

        public override void Initialize(HistoryRequestParameters historyRequestParameters)
        {
            // The request is refused only when none of four licence rule items exist and the
            // symbol is allowed by neither of two rules. The error is reported before the
            // exception is thrown.
            if (Core.Instance.Licences.GetLicenceRuleItem(a.ah.난()) == null
                && Core.Instance.Licences.GetLicenceRuleItem(a.ah.냣()) == null
                && Core.Instance.Licences.GetLicenceRuleItem(a.ah.넎()) == null
                && Core.Instance.Licences.GetLicenceRuleItem(a.ah.냤()) == null)
            {
                if (!Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, a.ah.냤())
                    && !Core.Instance.RulesManager.IsAllowedBySymbol(historyRequestParameters?.Symbol, a.ah.난()))
                {
                    Core.Instance.Licences.OnLicenceCheckError($"{a.ah.냡()}{historyRequestParameters.Aggregation.Name}{a.ah.낙()}", String.Empty);

                    throw new ArgumentException(a.ah.낗());
                }
            }

            base.Initialize(historyRequestParameters);

            // Drops any base processor from an earlier Initialize so its events stop reaching this
            // instance.
            this.UnsubscribeBaseProcessor();

            // Requests that are not points-and-figures return here, leaving no base processor.
            if (historyRequestParameters.Aggregation is not HistoryAggregationPointsAndFigures aggregation)
                return;

            this._aggregation = aggregation;
            this._historyType = ((HistoryAggregationTime)aggregation).HistoryType;

            // Example: a tick period with multiplier 1 uses raw ticks, multiplier 10 uses 10-tick
            // bars, and a 5-minute period uses 5-minute time bars, all with the same history type.
            HistoryAggregation baseAggregation = null;
            if (aggregation.Period.BasePeriod == BasePeriod.Tick)
            {
                if (aggregation.Period.PeriodMultiplier == 1)
                    baseAggregation = new HistoryAggregationTick(((HistoryAggregationTime)aggregation).HistoryType);
                else
                    baseAggregation = new HistoryAggregationTickBars(((HistoryAggregationTime)aggregation).Period.PeriodMultiplier, ((HistoryAggregationTime)aggregation).HistoryType);
            }
            else
                baseAggregation = new HistoryAggregationTime(((HistoryAggregationTime)aggregation).Period, ((HistoryAggregationTime)aggregation).HistoryType);

            // Only a copy is changed, so the caller's parameters keep the points-and-figures
            // aggregation.
            var copy = historyRequestParameters.Copy;
            copy.Aggregation = baseAggregation;

            this._baseProcessor = Core.Instance.HistoryAggregations.CreateHistoryProcessor(copy);

            if (this._baseProcessor == null)
                throw new InvalidOperationException($"{a.ah.남()}{((HistoryAggregationTime)aggregation).Period}");

            // Live data reaches the columns only through these two handlers.
            this._baseProcessor.NewHistoryItem += this.BaseProcessor_NewHistoryItem;
            this._baseProcessor.HistoryItemUpdated += this.BaseProcessor_HistoryItemUpdated;
            this._symbol = historyRequestParameters.Symbol;
        }

        public override void CorrectHistoryRequestBorders(HistoryRequestParameters historyRequestParameters)
        {
            // Borders are corrected by the base processor, whose aggregation is the one actually
            // loaded.
            this._baseProcessor?.CorrectHistoryRequestBorders(historyRequestParameters);
        }

        public override IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder)
        {
            if (historyHolder == null)
                throw new ArgumentNullException(a.ah.낰());

            if (historyHolder.History == null)
                throw new ArgumentNullException(a.ah.낣());

            var histroyItems = this._baseProcessor.AggregateHistory(historyHolder);
            var items = new List<IHistoryItem>();

            // Restoring the withheld column makes it the last entry, so an update from the first
            // items can overwrite it.
            if (this._pendingItem != null)
            {
                items.Add(this._pendingItem);
                this._pendingItem = null;
            }

            // The last base item is skipped here and stored in _lastBaseItem, since it may still
            // be forming.
            for (int i = 0; i < histroyItems.Count - 1; i++)
            {
                var item = histroyItems[i];

                foreach (var t in this.ProcessItem(item))
                {
                    // Item1 is a newly started column and Item2 an updated one. The update
                    // overwrites the last entry, relying on that entry being the column in
                    // progress, and it runs before the append so the new column is not
                    // overwritten.
                    var (historyItem1, historyItem2) = t;
                    if (historyItem2 != null)
                        items[items.Count - 1] = historyItem2;

                    if (historyItem1 != null)
                        items.Add(historyItem1);
                }
            }

            this._lastBaseItem = histroyItems.LastOrDefault();

            // While loading is incomplete the last column may still change, so it is withheld in
            // _pendingItem.
            if (historyHolder.ProgressPercent < 100)
            {
                this._pendingItem = items.LastOrDefault();

                if (this._pendingItem != null)
                    items.Remove(this._pendingItem);
            }

            return items;
        }

        public override void ProcessQuote(MessageQuote messageQuote)
        {
            // Quotes go to the base processor, whose events then call the handlers below.
            this._baseProcessor?.ProcessQuote(messageQuote);
        }

        public override void Dispose()
        {
            this.UnsubscribeBaseProcessor();

            base.Dispose();
        }

        /// <summary>
        /// A new base item means the previous one is final, so that one is processed now. Updated
        /// columns are raised as updates and new columns as new items, in the order the pairs were
        /// produced.
        /// </summary>
        private void BaseProcessor_NewHistoryItem(object sender, HistoryEventArgs e)
        {
            if (this._lastBaseItem != null)
            {
                foreach (var t in this.ProcessItem(this._lastBaseItem))
                {
                    var (historyItem1, historyItem2) = t;
                    if (historyItem2 != null)
                        base.OnHistoryItemUpdated(new HistoryEventArgs { HistoryItem = historyItem2 });
                    if (historyItem1 != null)
                        base.OnNewHistoryItem(new HistoryEventArgs { HistoryItem = historyItem1 });
                }
            }

            this._lastBaseItem = e.HistoryItem;
        }

        private void BaseProcessor_HistoryItemUpdated(object sender, HistoryEventArgs e)
        {
            // Only the latest state is remembered; it turns into columns when the next base item
            // starts.
            this._lastBaseItem = e.HistoryItem;

            if (this._currentBar == null)
                return;

            // The same event arguments are forwarded with HistoryItem cleared, so no column is
            // attached to the update. Nothing is raised before the first column exists.
            e.HistoryItem = null;
            base.OnHistoryItemUpdated(e);
        }

        /// <summary>
        /// TicksRight is at least one past TicksLeft, so a bar never has a zero or negative span;
        /// for example, left 100 and right 100 give 101.
        /// </summary>
        private HistoryItemBar CreateBar(long ticksLeft, long ticksRight, double price) => new HistoryItemBar
        {
            TicksLeft = ticksLeft,
            TicksRight = Math.Max(ticksLeft + 1L, ticksRight),
            Open = price,
            High = price,
            Low = price,
            Close = price
        };

        /// <summary>
        /// When base.IsResetRequired reports a reset between the current column's start and the new
        /// item, the column and the direction are both cleared, so the next price starts a new
        /// first column.
        /// </summary>
        private void ResetIfRequired(IHistoryItem item)
        {
            if (this._currentBar == null || !base.IsResetRequired(this._currentBar.TicksLeft, item.TicksLeft))
                return;

            this._currentBar = null;
            this._direction = null;
        }

        private List<(IHistoryItem, IHistoryItem)> ProcessItem(IHistoryItem item)
        {
            this.ResetIfRequired(item);

            List<(IHistoryItem, IHistoryItem)> results = new();

            // Close style uses one price per item: the bar close, the bid or ask, or the trade
            // price.
            if (this._aggregation.Style == PointsAndFiguresStyle.Close)
            {
                if (!item.TryGetPriceData(this._symbol, this._historyType, out var priceData))
                    return results;

                var result = this.ProcessPrice((HistoryProcessorContainer.Core.CustomPriceData)priceData);
                results.Add(result);
            }
            else
            {
                if (!item.TryGetPriceData(this._symbol, this._historyType, out var priceData))
                    return results;

                // Equal high and low, as with quote ticks and trades, gives a single price.
                if (priceData.High == priceData.Low)
                {
                    var data = priceData.Clone();
                    data.Price = priceData.High;

                    var result = this.ProcessPrice((HistoryProcessorContainer.Core.CustomPriceData)data);
                    results.Add(result);
                }
                else
                {
                    // With no direction yet, an item whose open is below its close counts as 0,
                    // the value ProcessPrice assigns after an upward move. Both extremes are then
                    // visited, starting with the one in that direction.
                    int i = this._direction.HasValue ? (int)this._direction.Value : (item[PriceType.Open] < item[PriceType.Close] ? 0 : 1);

                    // Each clone keeps the item's time span and volume but carries a single
                    // extreme as Price.
                    var high = priceData.Clone();
                    high.Price = priceData.High;

                    var low = priceData.Clone();
                    low.Price = priceData.Low;

                    if (i == 0)
                    {
                        var result = this.ProcessPrice((HistoryProcessorContainer.Core.CustomPriceData)high);
                        results.Add(result);

                        // The second extreme passes volumeAlreadyCounted, so the item's volume,
                        // quote volume and tick count are added only once.
                        result = this.ProcessPrice((HistoryProcessorContainer.Core.CustomPriceData)low, true);
                        results.Add(result);
                    }
                    else
                    {
                        var result = this.ProcessPrice((HistoryProcessorContainer.Core.CustomPriceData)low);
                        results.Add(result);

                        result = this.ProcessPrice((HistoryProcessorContainer.Core.CustomPriceData)high, true);
                        results.Add(result);
                    }
                }
            }

            return results;
        }

        private (IHistoryItem, IHistoryItem) ProcessPrice(HistoryProcessorContainer.Core.CustomPriceData price, bool volumeAlreadyCounted = false)
        {
            // hb is the column to report as new and hb2 the one to report as updated.
            HistoryItemBar hb = null;
            HistoryItemBar hb2 = null;
            if (this._currentBar == null)
                this._currentBar = this.CreateBar(price.TicksLeft, price.TicksRight, price.Price);

            // NaN is treated as no value, which leaves the previous open interest or funding rate
            // in place.
            if (!double.IsNaN(price.OpenInterest))
                this._currentBar.OpenInterest = price.OpenInterest;

            if (!double.IsNaN(price.FundingRate))
                this._currentBar.FundingRate = price.FundingRate;

            if (!this._direction.HasValue)
            {
                if (!volumeAlreadyCounted)
                {
                    this._currentBar.Volume += price.Volume;
                    this._currentBar.QuoteAssetVolume += price.QuoteAssetVolume;
                    this._currentBar.Ticks += price.Ticks;
                }
                // Distance from the current close, which stays at the opening price until the
                // threshold is reached.
                double ticks = this._symbol.CalculateTicks(this._currentBar.Close, price.Price);
                // Example with BoxSize 5 and Reversal 3: the threshold is 15 ticks. A move of 17
                // moves the close by 17 / 5 * 5 = 15 ticks, and a move of -17 gives -15, because
                // integer division truncates toward zero.
                if (Math.Abs(ticks) >= this._aggregation.BoxSize * this._aggregation.Reversal)
                {
                    this._currentBar.TicksRight = Math.Max(this._currentBar.TicksLeft + 1, price.TicksRight);
                    this._currentBar.Close = this._symbol.CalculatePrice(this._currentBar.Close, (long)((int)ticks / this._aggregation.BoxSize * this._aggregation.BoxSize));
                    this._currentBar.Low = Math.Min(this._currentBar.Open, this._currentBar.Close);
                    this._currentBar.High = Math.Max(this._currentBar.Open, this._currentBar.Close);
                    this._currentBar.SetData(a.ah.낺(), ticks > 0 ? a.ah.냸() : a.ah.낚());
                    // The first column is reported as new only at the moment it reaches the
                    // threshold; before that each call reports nothing.
                    hb = this._currentBar;
                    this._direction = (ColumnDirection)(ticks > 0 ? 0 : 1);
                }
            }
            else
            {
                // The arguments are swapped for a falling column so that a positive count means a
                // move in the column's direction, as ProcessDirectionalMove expects.
                var ticks = this._direction == ColumnDirection.Rising ? this._symbol.CalculateTicks(this._currentBar.Close, price.Price) : this._symbol.CalculateTicks(price.Price, this._currentBar.Close);

                this.ProcessDirectionalMove(price, ticks, volumeAlreadyCounted, out hb2, out hb);
            }

            return (hb, hb2);
        }

        private void ProcessDirectionalMove(HistoryProcessorContainer.Core.CustomPriceData price, double ticks, bool volumeAlreadyCounted, out HistoryItemBar updatedBar, out HistoryItemBar newBar)
        {
            updatedBar = null;
            newBar = null;

            // continuationSign turns a box count into a price offset in the column's direction,
            // and reversalSign into an offset in the opposite direction.
            var continuationSign = this._direction == ColumnDirection.Rising ? 1 : -1;
            var reversalSign = this._direction == ColumnDirection.Rising ? -1 : 1;

            // A continuation is reported as an update even when it covers no whole box.
            if (ticks > 0)
            {
                // When the other extreme already counted the volume, TicksRight is not extended
                // either.
                if (!volumeAlreadyCounted)
                {
                    this._currentBar.TicksRight = Math.Max(this._currentBar.TicksLeft + 1, price.TicksRight);
                    this._currentBar.Volume += price.Volume;
                    this._currentBar.QuoteAssetVolume += price.QuoteAssetVolume;
                    this._currentBar.Ticks += price.Ticks;
                }

                // Only whole boxes count: with BoxSize 5, a move of 12 ticks advances the close by
                // 10, and a move of 4 leaves it unchanged.
                var boxes = (int)ticks / this._aggregation.BoxSize;

                if (boxes > 0)
                {
                    this._currentBar.Close = this._symbol.CalculatePrice(this._currentBar.Close, continuationSign * boxes * this._aggregation.BoxSize);
                    this._currentBar.Low = Math.Min(this._currentBar.Open, this._currentBar.Close);
                    this._currentBar.High = Math.Max(this._currentBar.Open, this._currentBar.Close);
                }

                updatedBar = this._currentBar;
            }
            else
            {
                // Zero ticks also land here and are handled as a counter-move below the threshold.
                ticks = Math.Abs(ticks);

                if (ticks >= this._aggregation.BoxSize * this._aggregation.Reversal)
                {
                    // With Reversal 1, a column that has not yet gained a box turns around in
                    // place instead of starting a new one. Its close is measured from Open; for
                    // example, 7 ticks with BoxSize 5 gives one 5-tick box in the new direction.
                    if (this._aggregation.Reversal == 1 && this.IsEmptyColumn(this._currentBar, this._aggregation.BoxSize))
                    {
                        this._currentBar.TicksRight = Math.Max(this._currentBar.TicksLeft + 1, price.TicksRight);
                        this._currentBar.Close = this._symbol.CalculatePrice(this._currentBar.Open, reversalSign * (int)ticks / this._aggregation.BoxSize * this._aggregation.BoxSize);
                        this._currentBar.Low = Math.Min(this._currentBar.Open, this._currentBar.Close);
                        this._currentBar.High = Math.Max(this._currentBar.Open, this._currentBar.Close);
                        this._currentBar.SetData(a.ah.낸(), true);
                        this._currentBar.SetData(a.ah.낺(), this._direction == ColumnDirection.Rising ? a.ah.낚() : a.ah.냸());

                        if (!volumeAlreadyCounted)
                        {
                            this._currentBar.Volume += price.Volume;
                            this._currentBar.QuoteAssetVolume += price.QuoteAssetVolume;
                            this._currentBar.Ticks += price.Ticks;
                        }

                        updatedBar = this._currentBar;
                    }
                    else
                    {
                        // The finished column ends one tick before the new price starts, but never
                        // earlier than its TicksLeft + 1.
                        this._currentBar.TicksRight = Math.Max(this._currentBar.TicksLeft + 1, price.TicksLeft - 1);
                        updatedBar = this._currentBar;

                        // The new column opens one box beyond the old close and closes the
                        // whole-box reversal distance away. With BoxSize 5 and a 17-tick drop from
                        // a rising close, Open is 5 ticks and Close 15 ticks below that close. It
                        // takes this price's volume, quote volume and tick count.
                        this._currentBar = new HistoryItemBar
                        {
                            TicksLeft = price.TicksLeft,
                            TicksRight = Math.Max(price.TicksLeft + 1, price.TicksRight),
                            Open = this._symbol.CalculatePrice(updatedBar.Close, reversalSign * this._aggregation.BoxSize),
                            Close = this._symbol.CalculatePrice(updatedBar.Close, reversalSign * (int)ticks / this._aggregation.BoxSize * this._aggregation.BoxSize),
                            Volume = price.Volume,
                            QuoteAssetVolume = price.QuoteAssetVolume,
                            Ticks = price.Ticks
                        };
                        // A column after a rising one falls, so its high is its open and its low
                        // its close; after a falling column the reverse holds.
                        this._currentBar.High = this._direction == ColumnDirection.Rising ? this._currentBar.Open : this._currentBar.Close;
                        this._currentBar.Low = this._direction == ColumnDirection.Rising ? this._currentBar.Close : this._currentBar.Open;
                        this._currentBar.SetData(a.ah.낺(), this._direction == ColumnDirection.Rising ? a.ah.낚() : a.ah.냸());
                        // The old column is reported as updated and the new one as new.
                        newBar = this._currentBar;
                    }

                    // Flips between 0 and 1 after either kind of reversal.
                    this._direction = (ColumnDirection)(this._direction == ColumnDirection.Rising ? 1 : 0);
                }
                else
                {
                    // A counter-move below the threshold only adds volume and time, and it reports
                    // nothing when the volume was already counted.
                    if (!volumeAlreadyCounted)
                    {
                        this._currentBar.TicksRight = Math.Max(this._currentBar.TicksLeft + 1, price.TicksRight);
                        this._currentBar.Volume += price.Volume;
                        this._currentBar.QuoteAssetVolume += price.QuoteAssetVolume;
                        this._currentBar.Ticks += price.Ticks;
                        updatedBar = this._currentBar;
                    }
                }
            }
        }

        /// <summary>
        /// A column is empty when it has gained no box, and the result depends only on Open and
        /// Close.
        /// </summary>
        private bool IsEmptyColumn(HistoryItemBar bar, int boxSize)
        {
            return bar.Open == bar.Close;
        }

        private void UnsubscribeBaseProcessor()
        {
            // With no processor the method does nothing, so repeated calls from Initialize and
            // Dispose are no-ops.
            if (this._baseProcessor == null)
                return;

            // Handlers are removed before disposal so the old processor no longer calls into this
            // instance.
            this._baseProcessor.NewHistoryItem -= this.BaseProcessor_NewHistoryItem;
            this._baseProcessor.HistoryItemUpdated -= this.BaseProcessor_HistoryItemUpdated;
            this._baseProcessor.Dispose();
            this._baseProcessor = null;
        }
    }
}
