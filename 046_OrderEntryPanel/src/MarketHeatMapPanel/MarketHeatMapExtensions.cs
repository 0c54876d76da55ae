/*
 * Adapts combo items into select items, and builds a symbol key that joins the symbol's Id and
 * ConnectionId.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace MarketHeatMapPanel
{
    static class MarketHeatMapExtensions
    {
        public static List<SelectItem> AsSelectItems(this List<ComboItem> items)
        {
            if (items == null)
                return null;

            return items.Select(i => new SelectItem(i.Title, i.Value)).ToList();
        }

        public static string GetReallyUniqueID(this Symbol symbol)
        {
            if (symbol == null)
                return string.Empty;

            // Adding ConnectionId keeps symbols with the same Id on different connections apart; a
            // null symbol gets an empty key.
            return $"{symbol.Id}:{symbol.ConnectionId}";
        }
    }
}
