/*
 * Each ruler metric turns the MeasureData of a drag into one display string. Angle works from the
 * two screen points, and BarsCount from the bar-index interval. The volume metrics read per-bar
 * volume analysis totals from the series history. Their base classes supply the bar range, the
 * readiness check and, for the field metrics, the value lookup.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace 냣
{
    internal class Angle : RulerMetric
    {
        protected override string LabelText => g.qf.냡냅();

        public Angle(RulerDefinition a)
            : base(a)
        {
        }

        /// <summary>
        /// Screen Y grows downward, so the Y difference is negated to make upward drags positive.
        /// For down (0,100) and current (100,0), -(100) / (0 - 100) = 1 and Atan gives 45°. The
        /// result always lies between -90 and 90.
        /// </summary>
        protected override string 낿(너.MeasureData a)
        {
            var p1 = a.MouseDownPosition;
            var p2 = a.CurrentMousePosition;
            var angle = Math.Atan((double)-(p1.Y - p2.Y) / (p1.X - p2.X)) * 180 / Math.PI;
            return $"{(int)Math.Round(angle)}{g.qf.냡낞()}";
        }
    }

    internal class BarsCount : RulerMetric
    {
        protected override string LabelText => g.qf.냡낮();

        public BarsCount(RulerDefinition a)
            : base(a)
        {
        }

        /// <summary>
        /// Both end bars are counted: Min 10 and Max 14 give 5.
        /// </summary>
        protected override string 낿(너.MeasureData a)
        {
            return (a.Bars.Max - a.Bars.Min + 1).ToString();
        }
    }
}

namespace 냤
{
    internal class BuyVolume : VolumeAnalysisFieldMetric
    {
        protected override string LabelText => g.qf.날낤();
        protected override VolumeAnalysisField VolumeAnalysisField => VolumeAnalysisField.BuyVolume;

        public BuyVolume(냣.RulerDefinition a)
            : base(a)
        {
        }

        /// <summary>
        /// Returns null when the bar has no volume analysis data or no totals.
        /// </summary>
        protected override double? GetValue(VolumeAnalysisData a)
        {
            return a?.Total?.BuyVolume;
        }
    }

    internal class VolumeAnalysisDelta : VolumeAnalysisFieldMetric
    {
        protected override string LabelText => g.qf.냎낾();
        protected override VolumeAnalysisField VolumeAnalysisField => VolumeAnalysisField.Delta;

        public VolumeAnalysisDelta(냣.RulerDefinition a)
            : base(a)
        {
        }

        protected override double? GetValue(VolumeAnalysisData a)
        {
            return a?.Total?.Delta;
        }
    }

    internal class DeltaVolumePercent : 넎.VolumeAnalysisMetric
    {
        protected override string LabelText => g.qf.냎낻();

        public DeltaVolumePercent(냣.RulerDefinition a)
            : base(a)
        {
        }

        /// <summary>
        /// Bars without totals are skipped. Volumes 100 and 300 with deltas 20 and -60 give -40 /
        /// 400 * 100 = -10; zero total volume gives 0 instead of dividing.
        /// </summary>
        protected override string 낿(너.MeasureData a)
        {
            if (!TryGetBarRange(a, out var detectedBars))
                return null;

            if (!IsVolumeAnalysisReady(a.Series.CashItem.historicalData, out var error))
                return error;

            double volumeSum = 0;
            double deltaSum = 0;
            for (var i = detectedBars.From; i <= detectedBars.To; i++)
            {
                var ha = a.Series.CashItem.historicalData[i, SeekOriginHistory.Begin];
                if (ha.VolumeAnalysisData?.Total == null)
                    continue;

                volumeSum += ha.VolumeAnalysisData.Total.Volume;
                deltaSum += ha.VolumeAnalysisData.Total.Delta;
            }

            var result = volumeSum != 0 ? deltaSum / volumeSum * 100 : 0;
            return result.ToString(g.qf.낭낥());
        }
    }

    internal class DeltaTrades : 넎.VolumeAnalysisMetric
    {
        protected override string LabelText => g.qf.냎냱();

        public DeltaTrades(냣.RulerDefinition a)
            : base(a)
        {
        }

        /// <summary>
        /// Returns null when no bar range is found and the readiness error text when the data is
        /// not ready; otherwise it sums trade deltas over the inclusive range and skips bars
        /// without totals.
        /// </summary>
        protected override string 낿(너.MeasureData a)
        {
            if (!TryGetBarRange(a, out var detectedBars))
                return null;

            if (!IsVolumeAnalysisReady(a.Series.CashItem.historicalData, out var error))
                return error;

            double deltaTradesSum = 0;
            for (var i = detectedBars.From; i <= detectedBars.To; i++)
            {
                var ha = a.Series.CashItem.historicalData[i, SeekOriginHistory.Begin];
                if (ha.VolumeAnalysisData?.Total == null)
                    continue;

                deltaTradesSum += ha.VolumeAnalysisData.Total.DeltaTrades;
            }

            return deltaTradesSum.ToString(g.qf.낭낥());
        }
    }
}
