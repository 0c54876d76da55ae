namespace DxFeedVendor.Models
{
    /// <summary>
    /// A class containing serialization templates.
    /// </summary>
    public static class Instrumental
    {
        /// <summary>
        /// Template for the response.
        /// </summary>
        public record Response
        {
            /// <summary>
            /// How many symbols (stocks) are not described.
            /// </summary>
            public int? MissingSymbols { get; init; }

            /// <summary>
            /// How many symbols (stocks) are supported the symbols criteria.
            /// </summary>
            public int OtherCount { get; init; }

            /// <summary>
            /// Definition of aggregated values covering a set of symbols.
            /// </summary>
            public DataPoint[] Datapoints { get; init; }

            /// <summary>
            /// Definitions of types and time periods for the instruments.
            /// </summary>
            public InstrumentCategory[] InstrumentCategories { get; init; }

            /// <summary>
            /// Canceled instruments.
            /// </summary>
            public object? Removed { get; init; }
        }

        /// <summary>
        /// Object-like literal.
        /// </summary>
        public record DataPoint
        {
            /// <summary>
            /// A unique key of the feature.
            /// </summary>
            public string Signature { get; init; }

            /// <summary>
            /// A name of the feature used in expressions.
            /// </summary>
            public string Name { get; init; }

            /// <summary>
            /// Parameters accepted by the feature.
            /// </summary>
            public DataPointParameter[] Parameters { get; init; }

            /// <summary>
            /// A type of existence.
            /// </summary>
            public DataPointSignatureType SignatureType { get; init; }

            /// <summary>
            /// A type of value.
            /// </summary>
            public DataPointType SignatureDataType { get; init; }

            /// <summary>
            /// A type of estimation.
            /// </summary>
            public string? DescriptionType  { get; init; }

            /// <summary>
            /// A parameter description for a methodology.
            /// </summary>
            public string DescriptionParameter  { get; init; }

            /// <summary>
            /// A type of measurements.
            /// </summary>
            public string? DescriptionUnitOfMeasurement  { get; init; }

            /// <summary>
            /// A human-undersandable alias for a feature.
            /// </summary>
            public string? DescriptionFullName  { get; init; }

            /// <summary>
            /// A type of visual measurements.
            /// </summary>
            public string? DescriptionFormat  { get; init; }

            /// <summary>
            /// A type of methodology for a feature.
            /// </summary>
            public string? DescriptionTooltip  { get; init; }

            /// <summary>
            /// Is it possible to aggregate the feature over the time period?
            /// </summary>
            public string? DescriptionIsAggregatedOverTime  { get; init; }

            /// <summary>
            /// Is it possible to aggregate the feature over the time offset?
            /// </summary>
            public string? DescriptionIsAggregatedOverTimeOffset  { get; init; }

            /// <summary>
            /// Is it possible to aggregate the feature over a number of candles?
            /// </summary>
            public string? DescriptionIsAggregatedOverCount  { get; init; }
        }

        /// <summary>
        /// A parameter accepted by a feature.
        /// </summary>
        public record DataPointParameter
        {
            /// <summary>
            /// A name of the parameter.
            /// </summary>
            public string Name { get; init; }

            /// <summary>
            /// A kind of the parameter's value.
            /// </summary>
            public DataPointParameterType Type { get; init; }
        }

        /// <summary>
        /// Kinds of parameter values.
        /// </summary>
        public enum DataPointParameterType
        {
            /// <summary>
            /// Number and Text parameters currently format to the same argument text in
            /// CreateDataPointExpression.
            /// </summary>
            Number,
            Text
        }

        /// <summary>
        /// Object-like literal.
        /// </summary>
        public record InstrumentCategory
        {
            /// <summary>
            /// How many instruments are available per funding and time periods.
            /// </summary>
            public int Count { get; init; }

            /// <summary>
            /// A Human-understandable alias for a feature.
            /// </summary>
            public string Name { get; init; }

            /// <summary>
            /// A list of funding types.
            /// </summary>
            public string[] Types { get; init; }

            /// <summary>
            /// A list of available time period types.
            /// </summary>
            public string[] TimePeriods { get; init; }
        }
    }
}
