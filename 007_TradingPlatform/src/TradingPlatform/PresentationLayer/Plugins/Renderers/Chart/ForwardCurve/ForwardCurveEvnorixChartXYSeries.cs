/*
 * Forward-curve XY series whose axis labels are expiration dates: each axis value indexes the tick
 * list that the constructor receives.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve
{
    public class ForwardCurveEvnorixChartXYSeries : EvnorixChartXYSeries
    {
        public object Tag { get => tag; set => tag = value; }

        List<long> expirationDates = new List<long>();
        private object tag;

        public ForwardCurveEvnorixChartXYSeries(List<long> expDates)
        {
            expirationDates = expDates;
        }

        /// <summary>
        /// The value is truncated to an int, so 2.7 reads entry 2; a null list or an index out of
        /// range gives an empty label, and the ticks are read as UTC.
        /// </summary>
        public override string FormatValue(int level, double value)
        {
            if (expirationDates == null || expirationDates.Count <= (int)value || 0 > (int)value)
            {
                return string.Empty;
            }
            return Core.Instance.TimeUtils.GetFormatedDate(new DateTime(expirationDates[(int)value], DateTimeKind.Utc));
        }
    }
}
