namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public partial class TableColumnDefinition
    {
        /// <summary>The column fits its width to its content (the trades panel's columns).</summary>
        public bool AutoSize;
        /// <summary>The column takes the width left over by the others.</summary>
        public bool AutoFill;

        /// <summary>
        /// A shown column of that kind and width, with its sizing flags (the trades panel's form, called with named
        /// autoSize/autoFill; the flags are nullable only so this stands beside the (…, Visible, Hidden) constructor).
        /// </summary>
        public TableColumnDefinition(string HeaderKey, TableComparingType ColumnType, int Width, bool? autoSize, bool? autoFill)
            : this(HeaderKey, ColumnType, Width)
        {
            this.AutoSize = autoSize == true;
            this.AutoFill = autoFill == true;
        }
    }
}
