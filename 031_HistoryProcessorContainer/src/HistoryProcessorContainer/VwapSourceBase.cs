/*
 * Builds a VWAP series keyed by item time, where each entry carries cumulative sums, a half-range
 * coefficient, a direction and a deviation width. AddData folds an item into the running sums and
 * takes a new base when a new period starts, so later items in that period replace the previous
 * contribution. SetAdd then writes or overwrites the entry for that time and computes its
 * deviation by the chosen method. GetLast returns the newest entry, and Dispose drops the series.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using VwapItem = HistoryProcessorVwap.VwapHistoryItem;

namespace HistoryProcessorContainer
{
    internal class VwapSourceBase: IDisposable
    {
        /// <summary>
        /// Each Previous field is the base fixed at the start of the current period; the matching
        /// Summ or unsuffixed field is that base plus the latest item only.
        /// </summary>
        protected double CumulativeVolumePricePrevious;
        protected double CumulativeVolumePrevious;
        protected double CumulativeVolumePricePreviousSumm;
        protected double CumulativeVolumeSumm;
        protected double CumulativePriceVolumeSquared;
        protected double CumulativePriceVolumeSquaredPrevious;
        protected double PriceHighPrevious;
        protected double PriceLowPrevious;
        protected double PriceHigh;
        protected double PriceLow;
        /// <summary>
        /// Sum of the final VWAP of every earlier timestamp, read only by the StandardDeviation
        /// method.
        /// </summary>
        protected double VwapValue;
        protected DateTime RightRangeTime;

        public SortedList<DateTime, VwapItem> VWAPs { get; private set; }
        public DateTime LeftRange { get; private set; }
        public DateTime RightRange { get; private set; }
        public bool IsCompleted { get; private set; }

        protected readonly int SourceIndex;
        protected readonly VwapStdCalculationType StdCalculationType;
        protected readonly VwapDataType DataType;

        public VwapSourceBase(DateTime leftRange, DateTime rightRange, int idx, VwapDataType dataType, VwapStdCalculationType stdCalcType)
        {
            SourceIndex = idx;

            VWAPs = new SortedList<DateTime, VwapItem>();

            DataType = dataType;
            StdCalculationType = stdCalcType;

            PriceHigh = double.MinValue;
            PriceLow = double.MaxValue;

            LeftRange = leftRange;
            RightRange = rightRange;

        }
        public virtual void AddData(HistoryProcessorVwap.Models.IVWAPSourceItem item, bool newPeriod)
        {
            // Example: size 5 at price 10 gives sums 5 and 50; a new period with size 3 at 12
            // makes the base 5 and 50 and the sums 8 and 86; a same-period update to size 4 at 12
            // then gives 9 and 98, not 12 and 146.
            if (newPeriod)
            {
                CumulativeVolumePricePrevious = CumulativeVolumePricePreviousSumm;
                CumulativeVolumePrevious = CumulativeVolumeSumm;
                PriceHighPrevious = PriceHigh;
                PriceLowPrevious = PriceLow;
                CumulativePriceVolumeSquaredPrevious = CumulativePriceVolumeSquared;
            }

            CumulativeVolumeSumm = CumulativeVolumePrevious + item.Size;
            CumulativeVolumePricePreviousSumm = CumulativeVolumePricePrevious + (item.Price * item.Size);

            // Extremes are tested against the period-start values, so within one period the latest
            // item that beats them sets PriceHigh or PriceLow.
            if (PriceHighPrevious < item.Price)
                PriceHigh = item.Price;

            if (PriceLowPrevious > item.Price)
                PriceLow = item.Price;

            SetAdd(item);
        }
        protected void SetAdd(HistoryProcessorVwap.Models.IVWAPSourceItem item)
        {
            // A new timestamp finalises the current last entry, so its value joins VwapValue; an
            // update at an existing time leaves VwapValue unchanged.
            bool isNewTime = !VWAPs.ContainsKey(item.Time);
            if (StdCalculationType == VwapStdCalculationType.StandardDeviation && isNewTime && VWAPs.Count > 0)
            {
                VwapValue += VWAPs.Values[VWAPs.Values.Count - 1].Value;
            }

            // Zero cumulative volume gives NaN or infinity under double division.
            double vwap = CumulativeVolumePricePreviousSumm / CumulativeVolumeSumm;

            // The entry is stored before the deviation is computed so that the StandardDeviation
            // count includes it; a close equal to the VWAP counts as Down.
            VWAPs[item.Time] = new VwapItem()
            {
                RangeIndex = SourceIndex,
                Value = vwap,
                TimeLeft = item.Time,
                CumulativeVolume = CumulativeVolumeSumm,
                CumulativePriceMVolume = CumulativeVolumePricePreviousSumm,
                MPDCoefficient = (PriceHigh - PriceLow) / 2.0,
                Direction = item.Close > vwap ? VwapDirection.Up : VwapDirection.Down
            };
            RightRangeTime = item.Time;

            VWAPs[item.Time].STDCoefficient = SetAdd(item, vwap);
        }
        protected virtual double SetAdd(HistoryProcessorVwap.Models.IVWAPSourceItem item, double vwapValue)
        {
            double STD = 0d;
            switch (StdCalculationType)
            {
                case VwapStdCalculationType.StandardDeviation:
                    // Example: an earlier final value of 10 and a current value of 12 give a mean
                    // of 22 / 2 = 11 and squared deviations of 1 + 1 = 2. Dividing by Count - 1 =
                    // 1 gives a result of the square root of 2, about 1.414; a single entry
                    // returns 0.
                    double val = VwapValue + vwapValue;
                    int cnt = VWAPs.Count - 1;
                    if (cnt > 0)
                    {
                        double vwap = val / VWAPs.Count;

                        double devAmntSumm = 0;
                        foreach (var vwapValueItem in VWAPs.Values)
                            devAmntSumm += Math.Pow(vwapValueItem.Value - vwap, 2);

                        STD = Math.Sqrt(devAmntSumm / cnt);
                    }
                    break;
                case VwapStdCalculationType.VWAPVariance:
                    CumulativePriceVolumeSquared = item.Size * Math.Pow(item.Price, 2) + CumulativePriceVolumeSquaredPrevious;

                    // Volume-weighted mean of squared price minus squared VWAP; rounding can make
                    // it slightly negative, hence the clamp to zero.
                    double variance = (CumulativePriceVolumeSquared / CumulativeVolumeSumm) - Math.Pow(vwapValue, 2);
                    if (variance < 0)
                        variance = 0;

                    STD = Math.Sqrt(variance);
                    break;
            }
            return STD;
        }
        public void SetCompleted()
        {
            IsCompleted = true;
        }
        public VwapItem GetLast()
        {
            if (VWAPs.TryGetValue(RightRangeTime, out VwapItem val))
                return val;
            else
                return null;
        }
        /// <summary>
        /// After this VWAPs is null, so AddData or GetLast throws NullReferenceException.
        /// </summary>
        public virtual void Dispose()
        {
            VWAPs.Clear();
            VWAPs = null;
        }
    }
}
