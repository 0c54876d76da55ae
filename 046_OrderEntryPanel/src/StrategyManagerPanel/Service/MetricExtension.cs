/*
 * Turns an OpenTelemetry metric into one invariant-culture text value for display.
 * FormatMetricValue walks the metric's points and returns the first non-empty text
 * FormatValueToString gives for a point, or an empty string when no point gives one.
 * FormatValueToString picks a sum or a last gauge value according to the type's double, long and
 * sum flags.
 */
using OpenTelemetry.Metrics;
using System.Globalization;

namespace StrategyManagerPanel.Service
{
    public static class MetricExtension
    {
        public static string FormatMetricValue(this Metric metric)
        {
            foreach (var metricPoint in metric.GetMetricPoints())
            {
                string value = metricPoint.FormatValueToString(metric.MetricType);
                if (!string.IsNullOrEmpty(value))
                    return value;
            }

            return string.Empty;
        }

        public static string FormatValueToString(this MetricPoint metricPoint, MetricType metricType)
        {
            // Histograms get a fixed message rather than a number, which FormatMetricValue accepts
            // as non-empty text.
            if (metricType.IsHistogram())
                return "not supported metric type";

            if (metricType.IsDouble())
            {
                if (metricType.IsSum())
                    return metricPoint.GetSumDouble().ToString(CultureInfo.InvariantCulture);

                return metricPoint.GetGaugeLastValueDouble().ToString(CultureInfo.InvariantCulture);
            }

            if (metricType.IsLong())
            {
                if (metricType.IsSum())
                    return metricPoint.GetSumLong().ToString(CultureInfo.InvariantCulture);

                return metricPoint.GetGaugeLastValueLong().ToString(CultureInfo.InvariantCulture);
            }

            // Null lets FormatMetricValue skip this point and try the next.
            return null;
        }
    }
}
