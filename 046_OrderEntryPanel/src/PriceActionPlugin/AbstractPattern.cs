/*
 * Price pattern searches derive from this base. It holds their shared settings (pattern timeframe,
 * history depth in bars, and the volatility period that the probability is measured against) and
 * exposes them to the platform through the Settings property. Subclasses implement
 * CalculateProbability, and inside it they can load bars with GetHistoryByDepth, which widens the
 * requested time span until enough bars arrive. They report percent done through ReportProgress,
 * which raises OnProgressChanged for the caller. GetHistoryByDepth reads the protected token
 * field, so a subclass has to store its cancellation token there before calling it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using PriceActionPlugin.Patterns;
using TradingPlatform.BusinessLayer;

namespace PriceActionPlugin
{
    public abstract class AbstractPattern : ICustomizable
    {
        /// <summary>
        /// Timeframe of the bars the pattern is searched on; it also sets the time unit
        /// GetHistoryByDepth steps back by.
        /// </summary>
        public Period period;
        public Period ProbabilityTarget;

        /// <summary>
        /// Number of bars wanted; the settings editor keeps it at zero or above.
        /// </summary>
        protected int HistoryDepth;
        protected Symbol instrument;
        /// <summary>
        /// Checked at the start of every request loop in GetHistoryByDepth and passed into each
        /// history request.
        /// </summary>
        protected CancellationToken token;

        /// <summary>
        /// Raised by ReportProgress with a percent, only when the value differs from the last one
        /// reported.
        /// </summary>
        public event Action<int> OnProgressChanged;

        public int Progress { get; private set; }

        public abstract PatternType PatternType { get; }

        /// <summary>
        /// Defaults are daily bars, 2000 bars deep, and probability judged against weekly
        /// volatility.
        /// </summary>
        public AbstractPattern()
        {
            period = Period.DAY1;
            HistoryDepth = 2000;
            ProbabilityTarget = Period.WEEK1;
        }

        public abstract Task<PatternResult> CalculateProbability(Symbol instrument, CancellationToken token);

        /// <summary>
        /// Set and get screen settings
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                // Choices offered for the pattern timeframe; the current period must be one of
                // these, or the First call below throws InvalidOperationException.
                var periodItems = new List<SelectItem>
                {
                    new SelectItem("1 minute", Period.MIN1),
                    new SelectItem("5 minutes", Period.MIN5),
                    new SelectItem("15 minutes", Period.MIN15),
                    new SelectItem("30 minutes", Period.MIN30),
                    new SelectItem("1 hour", Period.HOUR1),
                    new SelectItem("4 hours", Period.HOUR4),
                    new SelectItem("1 day", Period.DAY1)
                };
                // Likewise the current ProbabilityTarget must be one of these four values when the
                // getter runs.
                var probabilityTargetItems = new List<SelectItem>
                                             {
                                                 new SelectItem("Hour volatility", Period.HOUR1),
                                                 new SelectItem("4 hour volatility", Period.HOUR4),
                                                 new SelectItem("Day volatility", Period.DAY1),
                                                 new SelectItem("Week volatility", Period.WEEK1)
                                             };
                return new List<SettingItem>
                {
                    {
                        new SettingItemSelectorLocalized("PatternTimeFrame", periodItems.First(c=>(Period)c.Value == period), periodItems){
                            Text = loc._("Pattern timeframe"),
                            SortIndex=10
                        }
                    },
                    new SettingItemInteger("HistoryDepth", HistoryDepth){
                         Text = loc._("History depth"),
                         SortIndex = 20,
                         Minimum = 0
                    },
                    {
                        new SettingItemSelectorLocalized("ProbabilityTarget", probabilityTargetItems.First(c=>(Period)c.Value == ProbabilityTarget), probabilityTargetItems){
                            Text = loc._("Probability target"),
                            SortIndex=30
                        }
                    }

                };
            }
            set
            {
                // Each key matches a name used in the getter; a key absent from the incoming list
                // leaves its field unchanged.
                var items = new SettingsHolder(value);
                if (items.TryGetValue("PatternTimeFrame", out var patternTimeFrame))
                    period = (Period)((SelectItem)patternTimeFrame.Value).Value;
                if (items.TryGetValue("HistoryDepth", out var historyDepth))
                    HistoryDepth = (int)historyDepth.Value;
                if (items.TryGetValue("ProbabilityTarget", out var probabilityTargetTimeFrame))
                    ProbabilityTarget = (Period)((SelectItem)probabilityTargetTimeFrame.Value).Value;
            }
        }

        /// <summary>
        /// Helper method for calculate DateTime by Period
        /// </summary>
        protected static DateTime CalculateToDateByPeriod(
            DateTime fromDate, Period period, int historyDepth,
            PeriodCalculationVarints periodCalculationVarints)
        {
            // Add moves forward in time from fromDate, Substruct moves backward.
            var rule = periodCalculationVarints == PeriodCalculationVarints.Add ? 1 : -1;
            // For a period with base Hour and multiplier 4, depth 2000 and Substruct, this gives 4
            // * 2000 * -1 = -8000, so the result is 8000 hours before fromDate.
            int multiplicator = period.PeriodMultiplier * historyDepth * rule;

            // Only Day, Minute and Hour bases are handled; any other base throws
            // ArgumentException.
            return period.BasePeriod switch
            {
                BasePeriod.Day => fromDate.AddDays(multiplicator),
                BasePeriod.Minute => fromDate.AddMinutes(multiplicator),
                BasePeriod.Hour => fromDate.AddHours(multiplicator),
                _ => throw new ArgumentException("Unsupported multiplyer")
            };
        }

        /// <summary>
        /// Extended version of instrument.GetHistoryMehtod
        /// </summary>
        protected HistoricalData GetHistoryByDepth(
            Symbol instrument, HistoryAggregation aggregation, 
            Period period, int depth, DateTime from)
        {
            // This is the value returned if the first ranged request throws before result is
            // reassigned.
            var result = instrument.GetHistory(
                aggregation, DateTime.MinValue, DateTime.MinValue);
            try
            {
                int initialDepth = depth;
                // Each pass asks for the span that ends at from and covers initialDepth periods.
                // Spans with no bars can return fewer bars than periods, so the span keeps
                // widening until at least depth bars arrive.
                do
                {
                    // Cancellation here surfaces to the caller as OperationCanceledException,
                    // since only ArgumentOutOfRangeException is caught below.
                    token.ThrowIfCancellationRequested();
                    var toDate = from;
                    var fromDate = CalculateToDateByPeriod(toDate, this.period, initialDepth, PeriodCalculationVarints.Substruct);
                    var histParams = new HistoryRequestParameters
                    {
                        CancellationToken = token,
                        Aggregation = aggregation,
                        FromTime = fromDate,
                        ToTime = toDate
                    };
                    result = instrument.GetHistory(histParams);
                    // Doubles the span for the next pass, e.g. 2000, then 4000, then 8000 periods.
                    initialDepth = initialDepth *= 2;
                    // On cancellation the latest, possibly short, result is returned instead of
                    // requesting again.
                    if (token.IsCancellationRequested)
                        return result;
                } while (result.Count < depth);
            }
            catch (ArgumentOutOfRangeException e)
            {
                // AddDays, AddMinutes and AddHours throw ArgumentOutOfRangeException once the span
                // would reach before DateTime.MinValue; the error is logged and the last fetched
                // history is returned.
                Core.Instance.Loggers.Log(e);
            }

            return result;
        }

        /// <summary>
        /// Helper method for nice progress report
        /// </summary>
        protected void ReportProgress(int percent)
        {
            // Repeated percents are skipped, so listeners are notified once per change.
            if (Progress != percent)
            {
                Progress = percent;
                OnProgressChanged?.Invoke(percent);
            }
        }

        /// <summary>
        /// Period calculation variations
        /// </summary>
        protected enum PeriodCalculationVarints
        {
            Add, Substruct
        }
    }
}
