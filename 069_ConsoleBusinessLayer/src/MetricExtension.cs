/*
 * Turns an OpenTelemetry metric into one display string. The metric's points are walked in order,
 * and the first point whose value formats to a non-empty string is returned.
 */
using System;
using System.Globalization;
using OpenTelemetry.Metrics;

namespace Console.BusinessLayer
{
    public static class MetricExtension
    {
        public static string FormatMetricValue(this Metric metric)
        {
            // ref readonly walks the points without copying each MetricPoint struct; if no point
            // gives any text, the result is an empty string.
            foreach (ref readonly var metricPoint in metric.GetMetricPoints())
            {
                string result = metricPoint.FormatValueToString(metric.MetricType);
                if (!string.IsNullOrEmpty(result))
                    return result;
            }
            return string.Empty;
        }

        public static string FormatValueToString(this MetricPoint metricPoint, MetricType metricType)
        {
            // A histogram gets fixed text. Double and long metrics each split into sum or last
            // gauge value, written in invariant culture, so 2.5 becomes "2.5". Any other type
            // returns null, which FormatMetricValue skips.
            if (metricType.IsHistogram())
            {
                return "not supported metric type";
            }
            else if (metricType.IsDouble())
            {
                if (metricType.IsSum())
                {
                    return metricPoint.GetSumDouble().ToString(CultureInfo.InvariantCulture);
                }
                else // Gauge
                {
                    return metricPoint.GetGaugeLastValueDouble().ToString(CultureInfo.InvariantCulture);
                }
            }
            else if (metricType.IsLong())
            {
                if (metricType.IsSum())
                {
                    return metricPoint.GetSumLong().ToString(CultureInfo.InvariantCulture);
                }
                else // Gauge
                {
                    return metricPoint.GetGaugeLastValueLong().ToString(CultureInfo.InvariantCulture);
                }
            }
            return null;
        }
    }
}
