/*
 * Returns the table's selected Position items, leaving out any ClosedPosition, so closed rows
 * never count toward a selection.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Positions.Extensions
{
    using System.Collections.Generic;

    public static class TableExtensions
    {
        public static List<Position> GetSelectedPositions(this Table table)
        {
            return table.GetSelectedItems<Position>(p => p is not ClosedPosition);
        }
    }
}
