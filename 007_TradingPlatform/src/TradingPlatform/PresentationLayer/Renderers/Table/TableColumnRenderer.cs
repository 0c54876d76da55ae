/*
 * A base cell renderer: nothing is drawn and the tooltip is null unless a subclass overrides these
 * members.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TableColumnRenderer
    {
        public virtual void DrawCell(Graphics gr, TableDrawingCellEventArgs ev) { }

        public virtual string GetToolTip(TableRow row)
        {
            return null;
        }
    }
}
