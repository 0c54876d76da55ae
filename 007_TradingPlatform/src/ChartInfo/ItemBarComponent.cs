/*
 * Draws a vertical rounded info box: an upper band of header items, meaning visible
 * RangesWithHeaderItem columns ordered by HeaderSortIndex, and below it one row per non-header
 * item. Each row has its label in a left column and its value in a right column. OnCalculateBounds
 * sizes the box from the widest label and the widest value and keeps it inside the client area and
 * padding. base.Draw paints the rows, then DrawBarBody paints the header band over the top. The
 * band height stored in margins is read by OnCalculateBounds and OffsetX on the next Draw, so each
 * layout uses the previous draw's header height.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using ChartInfo.Base;
using DrawingHelpers;
using ChartInfo.Common;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using static ChartInfo.Text.TextLiterals;
using PluginResources = TradingPlatform.PresentationLayer.Plugins.Resources;

namespace ChartInfo
{
    /// <summary>
    /// Represents window for the items components (using ubuntu font)
    /// </summary>
    class ItemBarComponent : ItemComponent
    {
        /// <summary>
        /// Vertical gap in pixels above and below the content, and above rows whose type is in
        /// _columnsSecondPart.
        /// </summary>
        private const int Y_BACKGROUND_MARGIN = 5;
        private int MAX_WIDTH_LEFT;
        private int MAX_WIDTH_RIGHT;
        private Brush BRUSHBACK;
        private Brush BRUSHTEXT;
        private Rectangle margins;
        /// <summary>
        /// Column types that get an extra Y_BACKGROUND_MARGIN gap above their row; CalculateHeight
        /// reserves one gap per listed type whether or not such a column is present.
        /// </summary>
        private static List<Type> _columnsSecondPart
            = new List<Type>
            {
                typeof(ChangeValue),
            };
        protected override int LABEL_INDENT => 5;

        public override void Draw(Graphics g, ChartWindow w, List<ItemColumn> values)
        {
            base.Draw(g, w, values);
            this.DrawBarBody(g, values); // must be drawn at the end due to margins calculating
        }

        protected override void OnDrawBackground(Graphics g, ChartWindow w)
        {
            GraphicsDrawingExtensions.DrawRoundedRectangle(g, Bounds, 10, backGround, brushBAR, Color.Empty, new Pen(Application.Instance.Themes.SelectedTheme.AccentColor), false, null, null, false, false, 2);
        }

        protected override void OnCalculateBounds(Graphics g, ChartWindow w, List<ItemColumn> values)
        {
            // Each column starts at a 10-pixel minimum and grows to the widest measured label or
            // value.
            MAX_WIDTH_LEFT = 10;
            MAX_WIDTH_RIGHT = 10;

            foreach (ItemColumn value in values)
                MeasureTextWidths(g, value);

            Rectangle bounds = new();
            bounds.X = Bounds.X;
            bounds.Y = Bounds.Y;
            bounds.Width = MAX_WIDTH_LEFT + MAX_WIDTH_RIGHT;
            // Example: 4 rows of 15, a previous band of 35 and two margins of 5 give 60 + 35 + 10
            // = 105.
            bounds.Height = CalculateHeight(values) + margins.Height + Y_BACKGROUND_MARGIN * 2;

            // These checks read the current Bounds rather than the new rectangle. When it reaches
            // below the client area, the box moves to the client's left edge and, if its height
            // fits, up so that height ends at the bottom.
            if (Bounds.Bottom > w.ClientRectangle.Bottom)
            {
                bounds.X = w.ClientRectangle.X;
                if (w.ClientRectangle.Height >= Bounds.Height)
                {
                    bounds.Y = w.ClientRectangle.Bottom - Bounds.Height;
                }
            }

            // Shifts left by the amount that the current Bounds extends past the client's right
            // edge.
            if (bounds.Right > w.ClientRectangle.Right)
            {
                bounds.X = bounds.X - (Bounds.Right - w.ClientRectangle.Right);
            }

            // The padding clamps run last, so top and left padding take precedence over the bottom
            // and right adjustments.
            if (bounds.Y < w.PaddingTop)
            {
                bounds.Y = w.PaddingTop;
            }

            if (bounds.X < w.PaddingLeft)
            {
                bounds.X = w.PaddingLeft;
            }

            Bounds = bounds;
        }

        protected override void DrawItem(Graphics g, ItemColumn item, ref int curLeft, ref int curTop, ChartWindow w)
        {
            // Header items are painted by DrawBarBody in the band, not as rows.
            if (item.IsHeaderItem) return;

            if (IsDrawLabel(item))
                curTop += Y_BACKGROUND_MARGIN;

            Rectangle r = new();

            var left = curLeft;
            r.Y = curTop;
            r.X = curLeft;
            r.Width = Bounds.Width;
            r.Height = RowHeight;

            r = CheckRectFitsToChart(r, w);

            if (r.IsEmpty)
                return;

            g.DrawString(item.GetLabel(ShortMode), LabelFont, BRUSHLABEL, r, textFormat);

            // Values start MAX_WIDTH_LEFT after the row start, so all values line up in one
            // column.
            curLeft += MAX_WIDTH_LEFT;
            r.X = curLeft;
            r.Width = CalcWidthOfValues(item, g);
            r = CheckRectFitsToChart(r, w);

            if (r.IsEmpty)
                return;

            DrawValues(g, item, ref curLeft, ref curTop, left, r);
        }

        protected override Point OffsetX(ChartWindow w)
        {
            // Rows start below the header band height plus one margin.
            return new Point(Bounds.X + 3, Bounds.Y + margins.Height + Y_BACKGROUND_MARGIN);
        }

        public override void Init()
        {
            LabelFont = PluginResources.Fonts.UbuntuBold8;
            ValueFont = PluginResources.Fonts.UbuntuBold8;

            BRUSHBACK = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryBackColor);
            BRUSHTEXT = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
        }

        protected override List<ItemColumn> RemoveUnusedItems(List<ItemColumn> v)
        {
            if (!HideNAValues)
            {
                return v
                    .Where(c => c.Visible || c.IsHeaderItem)
                    .ToList();
            }
            else
            {
                return v
                    .Where(c => c.Visible || c.IsHeaderItem)
                    .Where(c => c.FormattedValue != NO_VALUE_LABEL)
                    .ToList();
            }
        }

        private void MeasureTextWidths(Graphics g, ItemColumn item)
        {
            int width_left = MeasureTextLabelWidth(item, g);
            int width_right = CalcWidthOfValues(item, g);

            MAX_WIDTH_LEFT = Math.Max(MAX_WIDTH_LEFT, width_left);
            MAX_WIDTH_RIGHT = Math.Max(MAX_WIDTH_RIGHT, width_right);
        }

        private void DrawValues(Graphics g, ItemColumn item, ref int curLeft, ref int curTop, int left, Rectangle r)
        {
            g.DrawString(item.FormattedValue, ValueFont, BRUSHVALUE, r, textFormat);
            curLeft += CalcWidthOfValues(item, g);
            // Moves down one row and restores curLeft to the row's start, so the next item begins
            // at the left column again.
            curTop += RowHeight;
            curLeft = left;
        }

        private void DrawBarBody(Graphics g, List<ItemColumn> values)
        {
            // This reads the list passed to Draw, not the filtered one, so HideNAValues does not
            // remove header items. With IndexValue at 10 and TimeValue at 20, the bar number comes
            // first.
            List<ItemColumn> data = values
                .Where(v => v.IsHeaderItem && v.Visible)
                .OfType<RangesWithHeaderItem>()
                .OrderBy(h => h.HeaderSortIndex)
                .Cast<ItemColumn>()
                .ToList();

            // Band height is one row per header item plus a margin; with no header items the band
            // is still drawn, 5 pixels tall.
            margins = new Rectangle(
                Bounds.X + 1,
                Bounds.Y + 1,
                Bounds.Width - 2,
                RowHeight * data.Count + Y_BACKGROUND_MARGIN);

            // Only the top corners are rounded, so the band joins the box below it.
            GraphicsDrawingExtensions.DrawRoundedRectangle(g, margins, 10, backGround, brushBAR, Color.Empty, null, false, null, null, RectangleEdgeFilter.TopLeft | RectangleEdgeFilter.TopRight, default(Point), 2, 0);

            if (!data.Any()) return; // no need to draw

            var curLeft = (Bounds.X + 3);
            var curTop = (Bounds.Y + Y_BACKGROUND_MARGIN);

            for (int k = 0; k < data.Count; k++)
            {
                var item = data[k];
                // Items with DrawLabel show the label and then the value on one line, offset by
                // the label width measured with ValueFont plus 6 pixels. The others show only
                // their value, in the label font and brush.
                if (item is RangesWithHeaderItem { DrawLabel: true })
                {
                    string label = item.GetLabel(ShortMode);

                    // Draw Label
                    int labelWidth = (int)g.MeasureString(label, ValueFont).Width;
                    g.DrawString(label, LabelFont, BRUSHLABEL, curLeft, curTop, textFormat);

                    // Draw Value
                    g.DrawString(item.FormattedValue, ValueFont, BRUSHVALUE, curLeft + labelWidth + 6, curTop, textFormat);
                }
                else
                {
                    // Draw normal text
                    g.DrawString(item.FormattedValue, LabelFont, BRUSHLABEL, curLeft, curTop, textFormat);
                }

                curTop += RowHeight;
            }
        }

        private int CalculateHeight(List<ItemColumn> values)
        {
            var height = 0;

            foreach (ItemColumn item in values)
            {
                if (item.IsHeaderItem)
                    continue;

                height += RowHeight;
            }

            // Example: 3 non-header rows of 15 with one listed type give 45 + 5 = 50.
            return height + _columnsSecondPart.Count() * Y_BACKGROUND_MARGIN;
        }

        private static bool IsDrawLabel(ItemColumn item)
            => _columnsSecondPart.Contains(item.GetType());
    }
}
