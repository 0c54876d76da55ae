using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace WatchlistPanel
{
    /// <summary>
    /// Per-symbol state: one indicator attached to one HistoricalData loaded at TimeAggregation.
    /// </summary>
    internal class IndicatorCalculationCacheItem : IDisposable
    {
        public bool IsEnoughForCalculation
        {
            get
            {
                bool isEnough = false;

                switch (this.Indicator)
                {
                    case IRangeWatchlistIndicator ind:
                        // For range indicators, the loaded history counts as enough when its first
                        // bar starts less than one bar's duration after now minus MinHistoryRange.
                        // For example, with MinHistoryRange of 1 day and 1-minute bars, FromTime
                        // must fall within 1 minute of exactly 24 hours ago.
                        isEnough = (this.HistoricalData.FromTime - ( Core.Instance.TimeUtils.DateTimeUtcNow - ind.MinHistoryRange) < this.HistoricalData.Aggregation.GetPeriod.Duration);
                        break;
                    case IWatchlistIndicator ind:
                        isEnough = this.Indicator.Count >= ind.MinHistoryDepths;
                        break;
                }

                // Indicators that implement neither interface are never reported as ready.
                return isEnough;
            }
        }

        public bool RequireReloading { get; set; }

        public IndicatorDescription IndicatorDescription { get; set; }

        public Period TimeAggregation { get; set; }

        public Symbol Symbol { get; set; }

        public Indicator Indicator { get; set; }

        public HistoricalData HistoricalData { get; set; }

        public IndicatorCalculationCacheItemStatus ProcessStatus { get; set; }

        public void Dispose()
        {
            // A volume analysis still running is aborted before the history it works on is
            // disposed.
#if AREA_VOLUME_ANALYSIS
            if (this.Indicator is IVolumeAnalysisIndicator && this.Indicator.HistoricalData?.VolumeAnalysisCalculationProgress != null &&
                this.Indicator.HistoricalData?.VolumeAnalysisCalculationProgress?.State != VolumeAnalysisCalculationState.Completed)
                this.Indicator.HistoricalData?.VolumeAnalysisCalculationProgress.AbortLoading();
#endif

            if (this.Indicator != null)
                this.HistoricalData?.RemoveIndicator(this.Indicator);

            this.HistoricalData?.Dispose();

            // Marks the item Canceled so it is not shown as loading after disposal.
            ProcessStatus = IndicatorCalculationCacheItemStatus.Canceled;
        }

        internal void SetHistoricalData(HistoricalData hd)
        {
            if (hd == null)
                return;

            // Detaches the indicator from any earlier history so it is never attached to two
            // histories at once.
            this.Clear();

            this.HistoricalData = hd;
            this.HistoricalData.AddIndicator(Indicator);

            var name = Indicator.ShortName;
            // When the history is time-based, the period is appended to the name, giving for
            // example "EMA 5 min".
            if (this.Indicator.HistoricalData.Aggregation is HistoryAggregationTime aggregation)
                name += $" {aggregation.Period.Format()}";

            this.IndicatorDescription.ShortName = name;
        }

        internal void SetIndicatorSettings(IList<SettingItem> value)
        {
            this.Indicator.Settings = value;
            this.Indicator.Refresh();
        }

        internal void Clear()
        {
            if (this.HistoricalData != null)
            {
                this.HistoricalData.RemoveIndicator(Indicator);
                this.HistoricalData = null;
            }

            if (this.Indicator != null)
            {
                this.Indicator.Clear();
                this.Indicator.HistoricalData?.Dispose();
            }
        }

        public override string ToString() => $"{Symbol} {Indicator.ShortName} {TimeAggregation}";
    }
}
