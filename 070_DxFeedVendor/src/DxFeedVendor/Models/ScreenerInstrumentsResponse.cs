/*
 * Mirrors a screener configuration reply: counts of missing and other symbols, data point
 * definitions with descriptive metadata, instrument categories with their types and time periods,
 * and a section for removed data. Unlike Instrumental.DataPoint, its data points carry nullable
 * inclusive bounds and nullable booleans for the aggregation flags, and they have no signature,
 * name or parameter list.
 */
using ScreenerDataModelsLibrary.Models.ScreenerOperands;

namespace DxFeedVendor.Models;

public record ScreenerInstrumentsResponse
{
    public int MissingSymbols { get; init; }

    public int OtherCount { get; set; }
    public DataPoint[] Datapoints { get; set; }

    public InstrumentCategory[] InstrumentCategories { get; set; }

    public RemovedData Removed { get; set; }

    public record DataPoint
    {
        public SignatureType SignatureType { get; init; }

        public string DescriptionType { get; init; }

        public string DescriptionParameter { get; init; }

        public string DescriptionUnitOfMeasurement { get; init; }

        public string DescriptionFullName { get; init; }

        /// <summary>
        /// Null when the reply gives no lower bound; the upper bound below works the same way.
        /// </summary>
        public double? DescriptionMinInclusive { get; init; }

        public double? DescriptionMaxInclusive { get; init; }

        public string DescriptionFormat { get; init; }

        public string DescriptionTooltip { get; init; }

        public bool? DescriptionIsAggregatedOverTime { get; init; }

        public bool? DescriptionIsAggregatedOverTimeOffset { get; init; }

        public bool? DescriptionIsAggregatedOverCount { get; init; }

        public SignatureDataType SignatureDataType { get; init; }
    }

    public record InstrumentCategory
    {
        public int Count { get; set; }
        public string Name { get; set; }

        public string[] Types { get; set; }

        public string[] TimePeriods { get; set; }
    }

    /// <summary>
    /// Has no members, so Newtonsoft drops whatever the removed section contains when filling it.
    /// </summary>
    public record RemovedData;
}
