/*
 * Computes, for each volume-analysis field, a minimum and maximum per time interval such as a day
 * or a week, so a value can be scaled against its own interval. A full Reinit builds an
 * IntervalGenerator spanning the history, allocates one bar per interval for each field, then
 * feeds every item that has volume data. Each item widens the min/max of the bar that contains its
 * time and records its exact time ticks. GetMax and GetMin look up a bar by those ticks.
 * Incremental Reinit calls advance the shared generator first, so items past the last interval get
 * new bars.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.IntervalGeneration;
using CachedVolumeAnalysisCalculator = Support.CachedVolumeAnalysisCalculator;
using GradientExtensions = Support.GradientExtensions;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace BookHeatMapSuport
{
    internal class VolumeStreamCalculator : CachedVolumeAnalysisCalculator, IDisposable
    {
        private readonly VolumeAnalysisField[] _vfieldsToCalculate;
        private readonly ISessionsContainer _sessionsContainer;
        private readonly Period _period;
        private readonly TimeZone _timeZone;
        /// <summary>
        /// One bar set per field; all sets share the same interval generator.
        /// </summary>
        private readonly IDictionary<VolumeAnalysisField, VolumeStreamBars> _calculatedVolumeStreamBarsFromCachedHistory;
        /// <summary>
        /// Created by the full Reinit; the single-item Reinit needs it, so a full Reinit must run
        /// first.
        /// </summary>
        private IntervalGenerator _intervalGenerator;
        private readonly GradientExtensions.VolumeStreamCalculationMode _calculationMode;

        public VolumeStreamCalculator(VolumeAnalysisField[] vfieldsToCalculate, GradientExtensions.VolumeStreamCalculationMode modeToCalculationVolueStream,
            ISessionsContainer sessionsContainer, Period period, TimeZone timeZone)
        {
            _vfieldsToCalculate = vfieldsToCalculate;
            _sessionsContainer = sessionsContainer;
            _period = period;
            _timeZone = timeZone;
            _calculatedVolumeStreamBarsFromCachedHistory = new Dictionary<VolumeAnalysisField, VolumeStreamBars>();
            _calculationMode = modeToCalculationVolueStream;
        }

        /// <summary>
        /// Only exact times of items fed earlier are found; any other time, or a field not being
        /// calculated, gives NaN.
        /// </summary>
        public double GetMax(VolumeAnalysisField field, long ticks)
        {
            return _calculatedVolumeStreamBarsFromCachedHistory.TryGetValue(field, out var volumeStreamBars)
                ? volumeStreamBars.GetMax(ticks)
                : double.NaN;
        }

        public double GetMin(VolumeAnalysisField field, long ticks)
        {
            return _calculatedVolumeStreamBarsFromCachedHistory.TryGetValue(field, out var volumeStreamBars)
                ? volumeStreamBars.GetMin(ticks)
                : double.NaN;
        }

        public void Reinit(HistoricalData historicalData)
        {
            if (historicalData.Count == 0)
                return;

            // Index 0 from Begin is the oldest item and index 0 from End is the newest; both are
            // times of items, not interval boundaries.
            var oldestDate = historicalData[0, SeekOriginHistory.Begin].TimeLeft;
            var latestDate = historicalData[0, SeekOriginHistory.End].TimeLeft;

            _intervalGenerator = new IntervalGenerator(oldestDate, _period, _sessionsContainer, _timeZone);
            // Pre-generates every interval up to the newest item, so AllocateBars can create bars
            // for the whole history.
            _intervalGenerator.MoveUntil(latestDate);

            foreach (var vfield in _vfieldsToCalculate)
            {
                // Bar sets are rebuilt per field on each call so they follow the current interval
                // generator; AllocateBars fills the new list.
                if (_calculatedVolumeStreamBarsFromCachedHistory.TryGetValue(vfield, out var volumeStreamBars))
                    volumeStreamBars.Dispose();

                _calculatedVolumeStreamBarsFromCachedHistory[vfield] = volumeStreamBars = new VolumeStreamBars(
                    _intervalGenerator, vfield, _calculationMode, _period);

                volumeStreamBars.AllocateBars();
            }

            // Items without volume analysis data are skipped, so their times stay unmapped and
            // later lookups for them give NaN.
            for (var i = 0; i < historicalData.Count; i++)
            {
                var historyItem = historicalData[i, SeekOriginHistory.Begin];

                if (historyItem.VolumeAnalysisData == null)
                    continue;

                Reinit(historyItem);
            }
        }

        /// <summary>
        /// Adds one item to every field's bar set. The generator only moves forward while the
        /// item's time is at or past the current interval's end, so older items leave it on the
        /// latest interval and rely on the bars already allocated.
        /// </summary>
        public void Reinit(IHistoryItem historyItem)
        {
            while (historyItem.TimeLeft >= _intervalGenerator.Current.To)
                _intervalGenerator.MoveNext();

            foreach (var source in _vfieldsToCalculate)
            {
                if (!_calculatedVolumeStreamBarsFromCachedHistory.TryGetValue(source, out var volumeStreamBars))
                    continue;

                // With a session container, items outside its sessions are not counted and their
                // times stay unmapped.
                if (_sessionsContainer != null && !_sessionsContainer.ContainsDate(historyItem.TimeLeft))
                    continue;

                volumeStreamBars.SetValueToBar(historyItem);
            }
        }

        /// <summary>
        /// Empties each bar set and drops them all; a later full Reinit rebuilds them.
        /// </summary>
        public void Dispose()
        {
            foreach (var volumeStreamBars in _calculatedVolumeStreamBarsFromCachedHistory.Values)
                volumeStreamBars.Dispose();

            _calculatedVolumeStreamBarsFromCachedHistory.Clear();
        }

        /// <summary>
        /// Min/max for one interval; Index always equals its position in the owning list, which the
        /// tick map relies on.
        /// </summary>
        private class VolumeStreamBar
        {
            public int Index { get; private set; }
            public Interval<DateTime> Range { get; private set; }
            public double MaxValue { get; private set; }
            public double MinValue { get; private set; }

            public VolumeStreamBar(int index, Interval<DateTime> range)
            {
                Index = index;
                Range = range;
                // Starting at the opposite extremes lets the first SetValue set both bounds. A bar
                // that never receives a value keeps MaxValue = double.MinValue and MinValue =
                // double.MaxValue.
                MaxValue = double.MinValue;
                MinValue = double.MaxValue;
            }

            /// <summary>
            /// Only widens the range and never narrows it. For example, values 5, 9 and 7 give
            /// MinValue 5 and MaxValue 9.
            /// </summary>
            internal void SetValue(double value)
            {
                if (MinValue > value)
                    MinValue = value;

                if (MaxValue < value)
                    MaxValue = value;
            }
        }

        private class VolumeStreamBars : IDisposable
        {
            private readonly List<VolumeStreamBar> _volumeStreamBars;
            /// <summary>
            /// Maps an item's time ticks to a bar index so repeated lookups and re-fed items skip
            /// the search.
            /// </summary>
            private readonly IDictionary<long, int> _ticksToBarIndex;
            private readonly IntervalGenerator _intervalGenerator;
            private readonly VolumeAnalysisField _vfield;
            private readonly GradientExtensions.VolumeStreamCalculationMode _mode;
            private readonly Period _period;
            /// <summary>
            /// Most recently used bar; in-order feeding usually hits it, which avoids a linear
            /// search.
            /// </summary>
            private VolumeStreamBar _lastBar;

            public VolumeStreamBars(IntervalGenerator intervalGenerator, VolumeAnalysisField vfield, GradientExtensions.VolumeStreamCalculationMode mode, Period period)
            {
                _intervalGenerator = intervalGenerator;
                _vfield = vfield;
                _mode = mode;
                _period = period;
                _volumeStreamBars = new List<VolumeStreamBar>();
                _ticksToBarIndex = new Dictionary<long, int>();
            }

            internal void AllocateBars()
            {
                // Starts from the current count and reassigns it after each add, so each new bar's
                // Index matches its list position.
                var i = _volumeStreamBars.Count;

                foreach (var interval in _intervalGenerator.Intervals)
                {
                    var volumeStreamBar = new VolumeStreamBar(i, interval);
                    _volumeStreamBars.Add(volumeStreamBar);
                    i = _volumeStreamBars.Count;
                    _lastBar = volumeStreamBar;
                }
            }

            internal void SetValueToBar(IHistoryItem historyItem)
            {
                var ticks = historyItem.TimeLeft;

                VolumeStreamBar volumeStreamBar = null;

                // Unmapped time: the last bar is tried first, then a linear search over all bars,
                // and finally a new bar is created from the generator's current interval.
                if (!_ticksToBarIndex.TryGetValue(ticks.Ticks, out var barIndex))
                {
                    if (_lastBar != null)
                        if (_lastBar.Range.Contains(ticks))
                        {
                            _ticksToBarIndex[ticks.Ticks] = _lastBar.Index;
                            volumeStreamBar = _lastBar;
                            CalculateVolumeStreamBar(volumeStreamBar, historyItem);
                            return;
                        }

                    volumeStreamBar = _volumeStreamBars.FirstOrDefault(item => item.Range.Contains(ticks));

                    if (volumeStreamBar == null)
                    {
                        var interval = _intervalGenerator.Current;

                        // An empty current interval means no bar can hold the item, so it is
                        // dropped and its time stays unmapped.
                        if (interval.IsEmpty)
                            return;

                        volumeStreamBar = new VolumeStreamBar(_volumeStreamBars.Count, interval);
                        _volumeStreamBars.Add(volumeStreamBar);
                    }

                    _ticksToBarIndex[ticks.Ticks] = volumeStreamBar.Index;
                    _lastBar = volumeStreamBar;
                }
                else
                {
                    // An already mapped time, such as the newest item fed again after an update,
                    // reuses its bar. Because SetValue only widens, values seen earlier for that
                    // time still count.
                    if (_volumeStreamBars.Count > barIndex)
                        volumeStreamBar = _volumeStreamBars[barIndex];
                }

                if (volumeStreamBar == null)
                    return;

                CalculateVolumeStreamBar(volumeStreamBar, historyItem);
                return;
            }

            private void CalculateVolumeStreamBar(VolumeStreamBar volumeStreamBar, IHistoryItem historyItem)
            {
                switch (_mode)
                {
                    case GradientExtensions.VolumeStreamCalculationMode.Bar:
                        // Bar mode counts one value per item, its total for the field. Level mode
                        // counts every price level's value, so the range spans levels as well as
                        // items.
                        volumeStreamBar.SetValue(historyItem.VolumeAnalysisData.Total.GetValue(_vfield));
                        break;
                    case GradientExtensions.VolumeStreamCalculationMode.Level:
                        // Items without price levels add nothing in Level mode, although their
                        // time is already mapped to the bar.
                        if (historyItem?.VolumeAnalysisData?.PriceLevels == null)
                            return;

                        foreach (var level in historyItem.VolumeAnalysisData.PriceLevels.Values)
                            volumeStreamBar.SetValue(level.GetValue(_vfield));
                        break;
                }
            }

            internal double GetMax(long ticks)
            {
                // For example, with a daily period and items at 10:00 and 14:00 with values 5 and
                // 9, GetMax for either time gives 9 and GetMin gives 5.
                if (_ticksToBarIndex.TryGetValue(ticks, out var barIndex))
                    return _volumeStreamBars[barIndex].MaxValue;

                return double.NaN;
            }

            internal double GetMin(long ticks)
            {
                if (_ticksToBarIndex.TryGetValue(ticks, out var barIndex))
                    return _volumeStreamBars[barIndex].MinValue;

                return double.NaN;
            }

            public void Dispose()
            {
                _volumeStreamBars.Clear();
                _ticksToBarIndex.Clear();
                _lastBar = null;
            }
        }
    }
}
