/*
 * Estimates how often breakouts of Price Action Zones reach an ATR-sized target rather than the
 * stop. CalculateProbability stores the instrument and token, then runs Calculate on a background
 * task. Calculate first checks whether recent bars touch a zone or cross an SL/TP border. If they
 * do, it slides a window back over HistoryDepth periods, and for each window it loads history,
 * rebuilds the zones with a fresh indicator copy and records stop or target hits. The zone lists
 * carry unresolved breakouts from one window to the next and are cleared at the start of each run;
 * the result is the share of target hits.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace PriceActionPlugin.Patterns.PricePivotPattern
{
    internal class PricePivotZonePattern: AbstractPattern
    {
        /// <summary>
        /// The ATR value, smoothed by EMA over this many bars, is used as the stop and target
        /// distance from a zone's Price.
        /// </summary>
        private const int ATR_PERIOD = 24;

        private Indicator pazIndicator;
        private Indicator atrIndicator;
        /// <summary>
        /// Time of the first bar of the pattern history when a pattern is found; it stays default
        /// otherwise.
        /// </summary>
        private DateTime PatternDate;
        /// <summary>
        /// Number of bars from the last matching bar to the end of the scanned history.
        /// </summary>
        private int Age;
        private List<Zone> IntersectedZonesBottom = new List<Zone>();
        private List<Zone> IntersectedZonesTop = new List<Zone>();

        /// <summary>
        /// Read from the PAZ indicator's settings on every access; the cast requires the stored
        /// value to be an int.
        /// </summary>
        private int PazZoneLength => (int)pazIndicator.Settings.GetItemByName("History Depth").Value;
        private int PazControlPoints => (int)pazIndicator.Settings.GetItemByName("Control points").Value;

        private int currentBarIndex;

        private int CurrentBarIndex
        {
            get => currentBarIndex;
            // Each assignment reports progress as a percentage of HistoryDepth; for example, index
            // 12 with HistoryDepth 48 reports 25. The pattern scan and the window loop both write
            // it, so the loop's increments continue from the scan's last index.
            set
            {
                currentBarIndex = value;
                ReportProgress((int)((decimal)currentBarIndex / HistoryDepth * 100));
            }
        }
        public override PatternType PatternType => PatternType.PricePivotZone;


        public PricePivotZonePattern() : base()
        {
            pazIndicator = CreatePaz();
            atrIndicator = CreateAtr();
        }

        private Indicator CreatePaz()
        {
            return Core.Instance.Indicators.CreateIndicator("Price Action Zones", "Trend",
                    "Trend", ScriptCreationType.None);
        }

        private Indicator CreateAtr()
        {
            return Core.Instance.Indicators.BuiltIn.ATR(ATR_PERIOD, MaMode.EMA, IndicatorCalculationType.ByPeriod);
        }

        public override IList<SettingItem> Settings
        {
            // Appends every PAZ indicator setting to the base settings with sort indices 40, 50,
            // 60 and so on, places them in one unnamed separator group and marks them as needing
            // confirmation before a change.
            get
            {
                var settings = base.Settings;
                var pazGroup = new SettingItemSeparatorGroup("", 0);
                var sortIndex = 40;

                foreach(var pazSetting in pazIndicator.Settings)
                {
                    pazSetting.SortIndex = sortIndex;
                    pazSetting.SeparatorGroup = pazGroup;
                    pazSetting.ValueChangingBehavior = SettingItemValueChangingBehavior.WithConfirmation;

                    settings.Add(pazSetting);

                    sortIndex += 10;
                }

                return settings;
            }

            set
            {
                // The same combined list is applied to both the base pattern and the PAZ
                // indicator.
                base.Settings = value;
                pazIndicator.Settings = value; 
            }
        }

        public override Task<PatternResult> CalculateProbability(Symbol instrument, CancellationToken token)
        {
            // Calculate reads the instrument and token from these fields, so they must be set
            // before the task starts.
            this.instrument = instrument;
            this.token = token;
            CurrentBarIndex = 0;

            return Task.Factory.StartNew(() =>
            {            
                return Calculate();
            });
        }

        public PatternResult Calculate()
        {
            // Resets per-run state so that Age, the date and open breakouts from an earlier run do
            // not leak into this one.
            PatternDate = default;
            Age = 0;
            IntersectedZonesBottom.Clear();
            IntersectedZonesTop.Clear();
            var result = new List<SlTpIntersection>();
            var rightBorder = Core.Instance.TimeUtils.DateTimeUtcNow;
            // leftBorder is now minus PazZoneLength periods, which is the start of the newest PAZ
            // window and the last window start the loop visits.
            var leftBorder = CalculateToDateByPeriod(rightBorder, period, PazZoneLength, PeriodCalculationVarints.Substruct);
            
            result = new List<SlTpIntersection>();

            var probability = 0;

            if(IsPatternExistsOnInstrument(rightBorder, out var patternLeftBorder))
            {
                PatternDate = patternLeftBorder;
                result.AddRange(GetAllIntersectionsWithSlTp(rightBorder, leftBorder));
            }
            else
            {
                probability = 0;
            }

            // Runs on both branches; when no pattern is found the list is empty and the result is
            // 0.
            probability = CalculateProbabilityPercent(result);
            // Setting the index to HistoryDepth reports 100 percent.
            CurrentBarIndex = HistoryDepth;

            return GeneratePatternResult(probability);

        }

        private PatternResult GeneratePatternResult(int probability)
        {
            return new PatternResult
            {
                ActionType = ActionType.Breakout,
                Age = Age,
                ControlPoints = PazControlPoints,
                DateTime = PatternDate,
                Instrument = instrument,
                PatternLength = PazZoneLength,
                Probability = probability,
                period = period,
                PatternType = this.PatternType
            };
        }

        private int CalculateProbabilityPercent(List<SlTpIntersection> slTpIntersections)
        {
            // Percentage of target hits among all recorded outcomes, truncated; for example, 3
            // target hits out of 4 outcomes gives 75. With no target hits it returns 0 before
            // dividing, so an empty list never reaches the division.
            var targetIntersectedCount = slTpIntersections.Where(i => i == SlTpIntersection.TpIntersected).Count();
            return targetIntersectedCount > 0 ? (int)((decimal)targetIntersectedCount / slTpIntersections.Count * 100) : 0;
        }

        private List<SlTpIntersection> GetAllIntersectionsWithSlTp(DateTime rightBorder, DateTime leftBorder)
        {
            var result = new List<SlTpIntersection>();
            // Window starts run from now minus HistoryDepth periods up to leftBorder in one-period
            // steps, and each window ends PazZoneLength periods after its start. With HistoryDepth
            // 100 and PazZoneLength 30, that gives 71 windows, the last one ending now.
            var currentDateBorder = CalculateToDateByPeriod(rightBorder, period, HistoryDepth, PeriodCalculationVarints.Substruct);
            while (currentDateBorder <= leftBorder)
            {
                // A cancelled token throws here, which ends the task with a cancellation
                // exception.
                token.ThrowIfCancellationRequested();

                var currentLeftBorder = CalculateToDateByPeriod(currentDateBorder, period, PazZoneLength, PeriodCalculationVarints.Add);
                result.AddRange(GetIntersectionsWithSlTp(currentLeftBorder));       
                currentDateBorder = CalculateToDateByPeriod(currentDateBorder, period, 1, PeriodCalculationVarints.Add);

                CurrentBarIndex++;
            }

            return result;
        }

        private List<Zone> GetZones(HistoricalData historicalData)
        {
            // A separate indicator instance with the current settings is attached to this history,
            // so the zones come from this window only; they are then read back from that
            // instance's settings.
            var pazIndicator = CreatePaz();
            pazIndicator.Settings = this.pazIndicator.Settings;
            historicalData.AddIndicator(pazIndicator);

            return ExtractZonesFromSettings(pazIndicator.Settings);
        }

        private List<Zone> ExtractZonesFromSettings(IList<SettingItem> settings)
        {
            var result = new List<Zone>();

            // Each "Zones" entry holds a list of named items; the casts throw if the stored types
            // differ.
            foreach (var zone in (List<SettingItem>)settings.GetItemByName("Zones").Value)
            {
                var values = (List<SettingItem>)zone.Value;

                result.Add(new Zone
                {
                    Top = (double)values.GetItemByName("Top").Value,
                    Bottom = (double)values.GetItemByName("Bottom").Value,
                    Price = (double)values.GetItemByName("Price").Value,
                    From = (DateTime)values.GetItemByName("From").Value,
                    To = (DateTime)values.GetItemByName("To").Value
                });
            }

            return result;
        }

        private HistoricalData GetPazHistory(DateTime rightBorder)
        {
            var historyType = new HistoryAggregationTime(period, instrument.HistoryType);
            // Loads PazZoneLength bars of the pattern period ending at rightBorder.
            return GetHistoryByDepth(instrument, historyType, period, PazZoneLength, rightBorder); 
        }

        private double GetSlTp(DateTime rightBorder)
        {
            // The ATR is computed on the probability-target period, but never on one shorter than
            // the PAZ period.
            var period = MakePeriodNoLessThanPazPeriod(ProbabilityTarget);
            var historyType = new HistoryAggregationTime(period, instrument.HistoryType);
            var historicalData = GetHistoryByDepth(instrument, historyType, period, PazZoneLength, rightBorder);
            var atr = CreateAtr();
            atr.Settings = atrIndicator.Settings;
            historicalData.AddIndicator(atr);

            // Reads the ATR at the newest bar of the history (its oldest bars have no full ATR period: NaN).
            return atr.GetValue(0);
        }

        /// <summary>
        /// Compares BasePeriod first, then PeriodMultiplier, and returns the longer period; ties go
        /// to the PAZ period. For example, with the same base, multiplier 4 beats 2.
        /// </summary>
        private Period MakePeriodNoLessThanPazPeriod(Period period)
        {
            var probabilityTargetPeriod = period;
            var pazPeriod = this.period;

            if (probabilityTargetPeriod.BasePeriod > pazPeriod.BasePeriod)
            {
                return probabilityTargetPeriod;
            }
            else if (probabilityTargetPeriod.BasePeriod == pazPeriod.BasePeriod && probabilityTargetPeriod.PeriodMultiplier > pazPeriod.PeriodMultiplier)
            {
                return probabilityTargetPeriod;
            }

            return pazPeriod;
        }

        private bool IsProbabilityTargetFulfilled(double SlTp, List<Zone> zones, double Open, double Close)
        {
            // A NaN ATR disables the check; otherwise the close is tested against downward borders
            // and the open against upward borders across all zones.
            if (double.IsNaN(SlTp))
            {
                return false;
            }
            return Calculator.CheckProbabilityTargetClose(Close, zones, SlTp) || Calculator.CheckProbabilityTargetOpen(Open, zones, SlTp);
        }

        /// <summary>
        /// Scans bars from the oldest, up to PazZoneLength of them, and keeps the last bar that
        /// enters a zone or crosses a border. Age then counts bars from that match to the end; for
        /// example, 30 bars with the last match at index 27 give Age 3.
        /// </summary>
        private bool IsPatternExistsOnInstrument(DateTime rightBorder, out DateTime leftBorder)
        {
            var historicalData = GetPazHistory(rightBorder);

            token.ThrowIfCancellationRequested();

            leftBorder = historicalData[0, SeekOriginHistory.Begin].TimeLeft;

            var zones = GetZones(historicalData);                                                                                                                                                                                                                                                                                                               

            var slTp = GetSlTp(rightBorder);

            HistoryItemBar patternItem = null;
            var patternIndex = 0;

            for (var index = 0;  index < historicalData.Count && index < PazZoneLength; index++)
            {
                var item = (HistoryItemBar)historicalData[index, SeekOriginHistory.Begin];
                var open = item.Open;
                var close = item.Close;
                var closeWithinOrInteresctZone = Calculator.IsCloseWithinOrIntersectZone(open, close, zones);
                var probabilityTargetIsFulfilled = IsProbabilityTargetFulfilled(slTp, zones, open, close);

                if (closeWithinOrInteresctZone || probabilityTargetIsFulfilled)
                {
                    patternItem = item;
                    patternIndex = index;
                }

                CurrentBarIndex = index;
            }

            if(patternItem != null)
            {
                Age = historicalData.Count - patternIndex;
            }

            return patternItem != null;
        }

        private HistoryItemBar GetRightMostItem(HistoricalData historicalData)
        {
            // Index Count - 1 counted from the beginning is the newest bar of the window.
            return (HistoryItemBar)historicalData[historicalData.Count - 1, SeekOriginHistory.Begin];
        }

        private List<SlTpIntersection> GetIntersectionsWithSlTp(DateTime rightBorder)
        {
            var result = new List<SlTpIntersection>();
            var paz = GetPazHistory(rightBorder);

            // An empty history records nothing and leaves open breakouts unchanged.
            if (paz.Count == 0)
            {
                return result;
            }

            var currentItem = GetRightMostItem(paz);
            var open = currentItem.Open;
            var close = currentItem.Close;
            var zones = GetZones(paz);
            

            foreach(var zone in zones)
            {
                if (Calculator.IsClosePriceIntersectZoneBottom(open, close, zone))
                {
                    // These lists are fields and keep zones across windows of one run, so a
                    // breakout stays open until a later bar hits its stop or target.
                    IntersectedZonesBottom.Add(zone);
                }
                
                if (Calculator.IsClosePriceIntercesctZoneTop(open, close, zone))
                {
                    IntersectedZonesTop.Add(zone);
                }
            }

            double? slTp = null;
            // The ATR is loaded only when a breakout is open, and slTp.Value is read only inside
            // loops over those lists, so an unset value is never read.
            if (IntersectedZonesBottom.Any() || IntersectedZonesTop.Any())
            {
                slTp = GetSlTp(rightBorder);
            }

            // Iterates over a copy so zones can be removed during the loop; each resolved zone is
            // dropped and counted once. Bottom breakouts are judged by the close of the window's
            // newest bar.
            foreach(var zone in IntersectedZonesBottom.ToList())
            {
                var slNordetiaIntersection = Calculator.CheckProbabilityTargetClose(close, zone, slTp.Value);

                if (slNordetiaIntersection != SlTpIntersection.None)
                {
                    IntersectedZonesBottom.Remove(zone);
                    result.Add(slNordetiaIntersection);
                }
            }


            // Top breakouts are judged by the open of the window's newest bar.
            foreach (var zone in IntersectedZonesTop.ToList())
            {
                var slNordetiaIntersection = Calculator.CheckProbabilitytTargetOpen(open, zone, slTp.Value);

                if (slNordetiaIntersection != SlTpIntersection.None)
                {
                    result.Add(slNordetiaIntersection);
                    IntersectedZonesTop.Remove(zone);
                }
            }

            return result;
        }
    }
}
