/*
 * Gives chart aggregations a sort order for use where IComparable is required: first by a fixed
 * rank per aggregation type, then by a type-specific value, then by date range.
 * GetAggregationIndex maps each type to its rank. CompareTo subtracts the two ranks and only looks
 * further when they are equal. The three private helpers break ties for time, tick-bar and volume
 * aggregations.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace ChartPanel.AdditionalScreens
{
    internal class HistoryAggregationWithRange : IComparable
    {
        public HistoryAggregation HistoryAggregation { get; set; }
        public DateTimeRange DateTimeRange { get; set; }

        /// <summary>
        /// Example: a time aggregation (rank 10) against a Renko one (rank 30) gives 10 - 30 = -20,
        /// so the time entry sorts first. Only a nonzero rank difference or a helper result stops
        /// the comparison before the date ranges are compared.
        /// </summary>
        public int CompareTo(object obj)
        {
            var secondAggregationWithRange = obj as HistoryAggregationWithRange;
            // Anything that is not a HistoryAggregationWithRange, including null, is rejected with
            // an exception rather than given an order.
            if (secondAggregationWithRange == null)
            {
                throw new ArgumentException("Can not compare with non HistoryAggregationWithRange");
            }
            var firstAggregationIndex = GetAggregationIndex(HistoryAggregation);
            var result = firstAggregationIndex - GetAggregationIndex(secondAggregationWithRange.HistoryAggregation);
            // Equal ranks mean both aggregations matched the same type check in
            // GetAggregationIndex, so the casts in these branches match the type that check
            // tested.
            if (result == 0 && firstAggregationIndex == 10)
            {
                result = CompareToHistoryAggregationTime((HistoryAggregationTime)HistoryAggregation, (HistoryAggregationTime)secondAggregationWithRange.HistoryAggregation);
            }
            if (result == 0 && firstAggregationIndex == 25)
            {
                result = CompareToHistoryAggregationTickBars((HistoryAggregationTickBars)HistoryAggregation, (HistoryAggregationTickBars)secondAggregationWithRange.HistoryAggregation);
            }
            if (result == 0 && firstAggregationIndex == 40)
            {
                result = CompareToHistoryAggregationTick((HistoryAggregationVolume)HistoryAggregation, (HistoryAggregationVolume)secondAggregationWithRange.HistoryAggregation);
            }
            // Types with no value comparison (Renko, Kagi, unranked and others) and equal tied
            // values fall through to the range comparison.
            if (result == 0)
            {
                result = DateTimeRange.CompareTo(secondAggregationWithRange.DateTimeRange);
            }

            return result;
        }

        /// <summary>
        /// The checks are tried in the order written and the first match wins. Any aggregation
        /// matching none of them gets 100, so it sorts after every listed type.
        /// </summary>
        private static int GetAggregationIndex(HistoryAggregation aggregation)
        {
            if (aggregation is HistoryAggregationRenko)
            {
                return 30;
            }
            if (aggregation is HistoryAggregationVolume)
            {
                return 40;
            }
            if (aggregation is HistoryAggregationHeikenAshi)
            {
                return 50;
            }
            if (aggregation is HistoryAggregationKagi)
            {
                return 60;
            }
            if (aggregation is HistoryAggregationRangeBars)
            {
                return 70;
            }
            if (aggregation is HistoryAggregationPointsAndFigures)
            {
                return 80;
            }
            if (aggregation is HistoryAggregationLineBreak)
            {
                return 90;
            }
            if (aggregation is HistoryAggregationTime)
            {
                return 10;
            }
            if (aggregation is HistoryAggregationTick)
            {
                return 20;
            }
            if (aggregation is HistoryAggregationTickBars)
            {
                return 25;
            }

            return 100;
        }

        private static int CompareToHistoryAggregationTime(HistoryAggregationTime agr1, HistoryAggregationTime agr2)
        {
            return agr1.Period.CompareTo(agr2.Period);
        }

        private static int CompareToHistoryAggregationTickBars(HistoryAggregationTickBars agr1, HistoryAggregationTickBars agr2)
        {
            return agr1.TicksCount.CompareTo(agr2.TicksCount);
        }

        /// <summary>
        /// Orders volume aggregations (rank 40) by VolumeValue.
        /// </summary>
        private static int CompareToHistoryAggregationTick(HistoryAggregationVolume agr1, HistoryAggregationVolume agr2)
        {
            return agr1.VolumeValue.CompareTo(agr2.VolumeValue);
        }
    }
}
