namespace DxFeedVendor.Models
{
    /// <summary>
    /// A class containing serialization templates.
    /// </summary>
    public static class InstrumentalScreener
    {
        /// <summary>
        /// Template for the request.
        /// </summary>
        public record Request
        {
            /// <summary>
            /// What type of instruments interest us.
            /// </summary>
            public string InstrumentCategory { get; init; }

            /// <summary>
            /// What range of time periods interest us.
            /// </summary>
            public List<DataPointExpression> DataPoints { get; init; }

            /// <summary>
            /// Symbol and instrument type selections.
            /// </summary>
            public List<Selector> Selectors { get; init; }

            /// <summary>
            /// A list of constraints to aggregated features.
            /// </summary>
            public List<Filter> Filters { get; init; }

            /// <summary>
            /// Always sent empty, so results come back in the server's own order.
            /// </summary>
            public List<object> Sorters { get; init; }

            /// <summary>
            /// Filter options.
            /// </summary>
            public ScreenOptions Options { get; init; }
        }

        /// <summary>
        /// Object-like literal.
        /// </summary>
        public record ScreenOptions
        {
            /// <summary>
            /// How many snapshots does Screener return per request.
            /// </summary>
            public int SnapshotSize { get; init; }

            /// <summary>
            /// Are preliminary aggregated values included in the result?
            /// </summary>
            public bool AllAsOutputs { get; init; }
        }

        /// <summary>
        /// Object-like literal.
        /// </summary>
        public record Filter
        {
            /// <summary>
            /// Index of the filtered feature in the data points list.
            /// </summary>
            public int Datapoint { get; init; }

            /// <summary>
            /// A list of constraints for the feature.
            /// </summary>
            public List<ExpressionFilter> Alternatives { get; init; }
        }

        /// <summary>
        /// Object-like literal.
        /// </summary>
        public record ExpressionFilter
        {
            /// <summary>
            /// What is the type of constraint: is, lt, gt, gte, lte.
            /// </summary>
            public string Predicate { get; set; }

            /// <summary>
            /// Is it a negation?
            /// </summary>
            public bool IsNot { get; set; }

            /// <summary>
            /// A list of string/int/number/etc arguments for the constraint.
            /// </summary>
            public List<string> Args { get; set; }
        }

        /// <summary>
        /// Object-like literal.
        /// </summary>
        public record DataPointExpression
        {
            /// <summary>
            /// A formula for the feature.
            /// </summary>
            public string? Expr { get; set; }

            /// <summary>
            /// A display name of the feature.
            /// </summary>
            public string? Name { get; set; }
        }

        /// <summary>
        /// Object-like literal.
        /// </summary>
        public record SelectorTitle : Selector
        {
            /// <summary>
            /// What type of instruments interest us.
            /// </summary>
            public new string Type { get; init; } = "Title";

            /// <summary>
            /// A list of symbols.
            /// </summary>
            public string[] Values { get; init; }
        }

        /// <summary>
        /// Object-like literal.
        /// </summary>
        public record SelectorType : Selector
        {
            /// <summary>
            /// What type of funding interests us.
            /// </summary>
            public new string Type { get; init; } = "Type";

            /// <summary>
            /// A list of funding types.
            /// </summary>
            public string[] Values { get; init; }
        }

        /// <summary>
        /// A selection criteria.
        /// </summary>
        public record Selector
        {
            /// <summary>
            /// Is that the symbol or the funding?
            /// </summary>
            public string Type { get; init; }
        }
    }
}
