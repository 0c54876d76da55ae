namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public partial class TableColumnDefinition
    {
        /// <summary>
        /// A shown column of that kind, 70 wide (046's trading signals table: created with its header only, or with a
        /// named comparingType, and sized by its initializer).
        /// </summary>
        public TableColumnDefinition(string headerKey, TableComparingType comparingType = TableComparingType.String)
            : this(headerKey, comparingType, 70)
        {
        }
    }
}
