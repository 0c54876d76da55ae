/*
 * Table cell renderer that draws the standard cell, then writes the formatted value itself. When
 * the subclass reports the row as trailing-stop enabled, it first draws an icon glyph and shifts
 * the text right to make room for it.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrdersPanel.Common
{
    public abstract class TrailingStopColumnRenderer : TableColumnRenderer
    {
        private SolidBrush brush = new SolidBrush(Color.FromArgb(68, 68, 68));
        /// <summary>
        /// Brush for the icon on selected rows, taking the theme's accent text color at
        /// construction.
        /// </summary>
        private SolidBrush selectedbrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);

        /// <summary>
        /// Decides per row whether the icon is drawn.
        /// </summary>
        protected abstract bool IsTrStopEnabled(TableItem tableItem);

        public override void DrawCell(Graphics gr, TableDrawingCellEventArgs ev)
        {
            base.DrawCell(gr, ev);
            // Insets the text area by one pixel on each side of the cell.
            var rect = new Rectangle(ev.cell.DisplayRectangle.X + 1, ev.cell.DisplayRectangle.Y + 1, ev.cell.DisplayRectangle.Width - 2, ev.cell.DisplayRectangle.Height - 2);

            if (IsTrStopEnabled(ev.tableItem))
            {
                Brush brush = ev.IsRowSelected ? selectedbrush : this.brush;
                gr.DrawString("\uE90F", Resources.Fonts.IconsFont10, brush, rect.Location.X, rect.Location.Y + 2);
                // Moves the text start 9 pixels right and narrows it by 8, leaving room for the
                // glyph.
                rect.X += 9;
                rect.Width -= 8;
            }

            gr.DrawString(ev.cell.FormattedValue, ev.Font, ev.cellBrush, rect, ev.contentSF);
            // Marks the cell as handled by this renderer.
            ev.Handled = true;
        }
    }
}
