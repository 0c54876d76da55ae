/*
 * Keeps one overall minimum and maximum per volume-analysis field across every history item it is
 * fed. Answers are valid only inside a time window that runs from the oldest item to the newest
 * item seen. A full Reinit sets the window start and feeds all items. Each single-item Reinit
 * widens the per-field values and can move the window end later. Queries outside the window, or
 * for fields never fed, return double.MaxValue.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace BookHeatMapSuport
{
    internal class VolumeStreamCalculatorFromCachedHistory : Support.CachedVolumeAnalysisCalculator, IDisposable
    {
        private readonly VolumeAnalysisField[] _sources;
        /// <summary>
        /// Stays at the default DateTime until a full Reinit sets it from the oldest item; only a
        /// full Reinit changes it.
        /// </summary>
        private DateTime _startHistoryDate;
        private DateTime _endHistoryDate;
 
        /// <summary>
        /// Neither dictionary is cleared by Reinit, so values from earlier Reinit calls are kept
        /// until Dispose.
        /// </summary>
        private readonly ConcurrentDictionary<VolumeAnalysisField, double> _vfieldsMaxFromCachedHistory;
        private readonly ConcurrentDictionary<VolumeAnalysisField, double> _vfieldsMinFromCachedHistory;
        private readonly Support.GradientExtensions.VolumeStreamCalculationMode _calculationMode;

        public VolumeStreamCalculatorFromCachedHistory(Support.GradientExtensions.VolumeStreamCalculationMode calculationMode, params VolumeAnalysisField[] sources)
        {
            _sources = sources;
            _calculationMode = calculationMode;
            _vfieldsMaxFromCachedHistory = new ConcurrentDictionary<VolumeAnalysisField, double>();
            _vfieldsMinFromCachedHistory = new ConcurrentDictionary<VolumeAnalysisField, double>();
        }

        public double GetMax(VolumeAnalysisField field, long ticks)
        {
            if (_startHistoryDate.Ticks <= ticks
                     && _endHistoryDate.Ticks >= ticks
                     && _vfieldsMaxFromCachedHistory.TryGetValue(field, out var value))
                return value;

            // Both GetMax and GetMin return double.MaxValue for a time outside the window or an
            // unknown field.
            return double.MaxValue;
        }

        public double GetMin(VolumeAnalysisField field, long ticks)
        {
            if (_startHistoryDate.Ticks <= ticks
                     && _endHistoryDate.Ticks >= ticks
                     && _vfieldsMinFromCachedHistory.TryGetValue(field, out var value))
                return value;

            return double.MaxValue;
        }

        public void Reinit(HistoricalData historicalData)
        {
            if (historicalData.Count == 0)
                return;

            _startHistoryDate = historicalData[0, SeekOriginHistory.Begin].TimeLeft;

            for (var i = 0; i < historicalData.Count; i++)
            {
                var historyItem = historicalData[i, SeekOriginHistory.Begin];

                Reinit(historyItem);
            }

            // Set again after the loop so the end matches the newest item, whatever earlier
            // incremental calls stored.
            _endHistoryDate = historicalData[0, SeekOriginHistory.End].TimeLeft;
        }

        /// <summary>
        /// Items without volume data are ignored entirely and do not extend the window.
        /// </summary>
        public void Reinit(IHistoryItem historyItem)
        {
            if (historyItem.VolumeAnalysisData == null)
                return;

            var ticks = historyItem.TimeLeft;

            foreach (var source in _sources)
            {
                switch (_calculationMode)
                {
                    case Support.GradientExtensions.VolumeStreamCalculationMode.Bar:
                        var value = historyItem.VolumeAnalysisData.Total.GetValue(source);
                        UpdateMaxMin(source, value);
                        break;
                    case Support.GradientExtensions.VolumeStreamCalculationMode.Level:
                        if (historyItem.VolumeAnalysisData.PriceLevels != null)
                            foreach (var level in historyItem.VolumeAnalysisData.PriceLevels.Values)
                                UpdateMaxMin(source, level.GetValue(source));
                        break;
                }
            }

            // Later items move the end forward, so incremental updates keep queries for new times
            // inside the window.
            if (_endHistoryDate < ticks)
                _endHistoryDate = ticks;
        }

        public void Dispose()
        {
            _vfieldsMaxFromCachedHistory.Clear();
            _vfieldsMinFromCachedHistory.Clear();
        }

        /// <summary>
        /// The first value for a field seeds both its max and its min. For example, values 4, 10
        /// and 2 give max 10 and min 2.
        /// </summary>
        private void UpdateMaxMin(VolumeAnalysisField field, double value)
        {
            if (_vfieldsMaxFromCachedHistory.TryGetValue(field, out var max))
            {
                // TryUpdate replaces the value only if it still equals the one read just before;
                // if it changed in between, this value is not applied.
                if (value > max)
                    _vfieldsMaxFromCachedHistory.TryUpdate(field, value, max);
            }
            else
                _vfieldsMaxFromCachedHistory.TryAdd(field, value);

            if (_vfieldsMinFromCachedHistory.TryGetValue(field, out var min))
            {
                if (value < min)
                    _vfieldsMinFromCachedHistory.TryUpdate(field, value, min);
            }
            else
                _vfieldsMinFromCachedHistory.TryAdd(field, value);
        }
    }
}
