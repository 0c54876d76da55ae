/*
 * The result of a table hit test: the zone and the row and column indexes, where -1 means none.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableHitTestInfo
    {
        public bool GroupedRow;
        public TableZone Zone = TableZone.Table;
        public int ColumnIndex = -1;
        public int RowIndex = -1;
    }
}
