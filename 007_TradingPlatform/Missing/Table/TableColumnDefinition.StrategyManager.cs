namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public partial class TableColumnDefinition
    {
        /// <summary>The column offers its filter (the strategies manager's log and metrics tables).</summary>
        public bool ShowFilter = true;
        /// <summary>The column shows its header.</summary>
        public bool ShowHeader = true;

        /// <summary>
        /// A shown column of that kind and width, with or without its filter and header (the strategies manager's form,
        /// called with named arguments; the parameters stand in this order only so it differs from the
        /// (…, Width, Visible, Hidden) constructor).
        /// </summary>
        public TableColumnDefinition(string headerKey, TableComparingType columnType, bool showFilter, bool showHeader, int defaultWidth)
            : this(headerKey, columnType, defaultWidth)
        {
            this.ShowFilter = showFilter;
            this.ShowHeader = showHeader;
        }
    }
}
