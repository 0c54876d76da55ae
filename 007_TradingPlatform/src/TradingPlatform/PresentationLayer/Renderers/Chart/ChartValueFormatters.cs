/*
 * Turns chart values into legend and axis text, either with plain ToString or with caller-supplied
 * delegates.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Both methods ignore level and use the current culture's default number format.
    /// </summary>
    public class ChartValueFormatterDefault : IChartValueFormatter
    {
        public virtual string FormatLegend(int level, double value)
        {
            return value.ToString();
        }

        public virtual string FormatValue(int level, double value)
        {
            return value.ToString();
        }
    }

    public class ChartValueFormatter : IChartValueFormatter
    {
        private Func<int, double, string> legendFormatter;
        private Func<int, double, string> valueFormatter;

        /// <summary>
        /// With one delegate, legend and value text share the same formatting.
        /// </summary>
        public ChartValueFormatter(Func<int, double, string> legendFormatter)
        {
            this.legendFormatter = legendFormatter;
            this.valueFormatter = legendFormatter;
        }

        public ChartValueFormatter(Func<int, double, string> legendFormatter, Func<int, double, string> valueFormatter)
        {
            this.legendFormatter = legendFormatter;
            this.valueFormatter = valueFormatter;
        }

        public virtual string FormatLegend(int level, double value)
        {
            return legendFormatter(level, value);
        }

        public virtual string FormatValue(int level, double value)
        {
            return valueFormatter(level, value);
        }
    }
}
