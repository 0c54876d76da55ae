namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public partial class TableColumnDefinition
    {
        /// <summary>
        /// A shown column of that kind with its width given as a float (046's account performance statistics table);
        /// the width is rounded to whole pixels.
        /// </summary>
        public TableColumnDefinition(string HeaderKey, TableComparingType ColumnType, float Width)
            : this(HeaderKey, ColumnType, (int)System.Math.Round(Width))
        {
        }
    }
}
