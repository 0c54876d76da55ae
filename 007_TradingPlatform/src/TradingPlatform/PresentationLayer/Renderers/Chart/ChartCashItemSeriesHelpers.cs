/*
 * Chart series values are formatted according to the series data type, and index bounds are
 * checked against the series count. A separate class holds fixed integer constants.
 */
using System;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using TradingPlatform.PresentationLayer.Renderers;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using TradingPlatform.BusinessLayer;

    internal static class ChartCashItemSeriesHelpers
    {
        public static string FormatValue(double value, ChartCashItemSeries it,
            Symbol symbol, ChartMvcModel chart)
        {
            // Relative values become percentages with three decimals, so 1.5 gives "1.500%". Log
            // values are first turned back through the series' log converter, then rounded to the
            // symbol's tick size, then formatted. Any other type is formatted directly with the
            // chart.
            switch (it.settings.DataType)
            {
                case ChartCashItemSeriesDataType.Relative:
                    return value.ToString("0.000") + "%";
                case ChartCashItemSeriesDataType.Log:
                    return symbol.FormatPrice(symbol.RoundPriceToTickSize(it.settings.logDataConverter.Revert(value), double.NaN), chart);
                default:
                    return symbol.FormatPrice(value, chart);
            }
        }

        /// <param name="value">index</param>
        public static bool IsIndexOutOfRange(int value, ChartCashItemSeries it)
        {
            // Valid indexes run from 0 to Count-1, so with Count 5, index 5 is out of range, and
            // with Count 0 every index is.
            return value < 0 || value >= it.Count;
        }
    }

    internal class ChartCashItemSeriesAnalyticsConstants
    {
        public const Int32 ANALYTICS_INCORRECT_ARGUMENTS_COUNTER = 3;
        public const Int32 ANALYTICS_INCORRECT_ARGUMENTS_TIMEOUT = 10;
        public const Int32 ANALYTICS_INCORRECT_ARGUMENTS_MAXIMUM = 300;

        public const Int32 ANALYTICS_SHORTEN_CANDLES_COUNTER = 10;
        public const Int32 ANALYTICS_SHORTEN_CANDLES_TIMEOUT = 300;

        public const Int32 ANALYTICS_NULL_ELEMENT_COUNTER = 10;
        public const Int32 ANALYTICS_NULL_ELEMENT_TIMEOUT = 20;
    }
}
