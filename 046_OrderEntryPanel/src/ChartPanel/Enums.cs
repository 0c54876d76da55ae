/*
 * Declares the chart's aggregation modes and its two coloring schemes.
 */
namespace ChartPanel
{
    enum AggregationMode
    {
        Auto,
        Custom
    }

    enum ColoringScheme
    {
        Histogram,
        Gradient
    }
}
