/*
 * Lays out and paints the heat-map cells in a flowing grid, left to right and wrapping rows
 * (Horizontal) or top to bottom and wrapping columns (Vertical), optionally sorted by value in
 * descending order. Each frame it paints the background, positions every visible cell through
 * GetPanelPosition, shifts it up by the scroll offset, colors and draws only the cells that
 * intersect the padded area, and records the total content height in maxClientRetangleHeight. It
 * then calls ScrollableRenderer.DrawBitmap, which derives the scroll range from that height, so
 * the layout must happen first.
 */
namespace MarketHeatMapPanel.Renderers.CellRenderer
{
    using System;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Toolbar;
    using MarketHeatMapPanel.Renderers.Common;

    class MarketHeatMapCellStackPanelRenderer : ToolBarSortedStackPanelRenderer
    {
        public MarketHeatMapCellStackPanelRenderer(INativeWindow window) : base(window)
        {
        }

        internal override void AddCell(DataContainer data)
        {
            // Each data container is wrapped in its own cell item.
            this.AddCell(new MarketHeatMapCellStackPanelItem(data));
        }

        protected override void DrawBitmap(Graphics gr)
        {
            var clientRect = new Rectangle(0, 0, Bounds.Width, Bounds.Height);

            DrawBackGround(gr, clientRect);

            // Cells are placed inside the bounds minus the padding on every side.
            var itemsRectangle = new Rectangle((int)Padding.Left, (int)Padding.Top, Bounds.Width - ((int)(Padding.Right + Padding.Left)), Bounds.Height - ((int)(Padding.Bottom + Padding.Top)));
            var currentPosition = itemsRectangle.Location;
            if (Items.Any())
            {
                var items = Items.ToList();
                if (AllowSortCells)
                {
                    // Comparing r to l gives descending order: after sorting, First holds the
                    // largest value and Last the smallest.
                    items.Sort(delegate (ToolBarRendererBaseItem l, ToolBarRendererBaseItem r)
                    {
                        var symbolR = ((BaseHeatMapViewItem)r);
                        var symbolL = ((BaseHeatMapViewItem)l);
                        return symbolR.GetValue().CompareTo(symbolL.GetValue());
                    });
                }

                // The color range ends are the values of the last and first items; they are the
                // extremes only when sorting is on.
                var topBorderValue = ((BaseHeatMapViewItem)items.Last()).GetValue();
                var bottomBorderValue = ((BaseHeatMapViewItem)items.First()).GetValue();

                for (var itemIndex = 0; itemIndex < items.Count; itemIndex++)
                {
                    var symbolCell = items[itemIndex] as BaseHeatMapViewItem;

                    // Hidden items and items that are not heat-map cells are skipped and do not
                    // move the layout position.
                    if (symbolCell == null || !items[itemIndex].Visible)
                    {
                        continue;
                    }

                    var cellPosition = GetPanelPosition(currentPosition, itemsRectangle, out Point nextPosition);

                    // Subtracting the scroll offset moves the content up as the user scrolls down.
                    symbolCell.CalcClientRectangle(cellPosition.X, cellPosition.Y - scroolPosition, CellWidth, CellHeight, gr);

                    // IsUserVisible is set for every laid-out cell, but only the intersecting ones
                    // get a background color and are drawn.
                    symbolCell.IsUserVisible = itemsRectangle.IntersectsWith(symbolCell.ClientRectangle);
                    if (symbolCell.IsUserVisible)
                    {
                        symbolCell.Background = GetElementBackgroundColor(symbolCell.GetValue(), topBorderValue, bottomBorderValue);
                        symbolCell.Draw(gr);
                    }

                    currentPosition = nextPosition;
                }
                // The first item's top Y is negative by the scrolled amount, so adding its
                // absolute value to the last item's bottom gives the full content height; for
                // example, a first Y of -46 and a last bottom of 300 give 346.
                maxClientRetangleHeight = Math.Abs(items.First().ClientRectangle.Y) + items.Last().ClientRectangle.Bottom;
            }

            base.DrawBitmap(gr);
        }

        /// <summary>
        /// Returns the top-left corner for the current cell and, through nextPosition, the point
        /// where the following cell starts. Example (Horizontal, area width 200, margins 5, cell
        /// 90): the first cell goes at (5,0) with next (100,0), the second at (105,0) with next
        /// (200,0), and the third has fullX 300 &gt; 200, so it wraps to (5,100).
        /// </summary>
        protected Point GetPanelPosition(Point currentPosition, Rectangle itemsArea, out Point nextPosition)
        {
            nextPosition = Point.Empty;
            Point retVal = new Point();
            // This is the right edge of the cell, including its left and right margins, when it is
            // placed at currentPosition.
            var fullPosotionX = CellMargin.Left + currentPosition.X + CellWidth + CellMargin.Right;
            var fullPosotionY = CellMargin.Top + currentPosition.Y + CellHeight + CellMargin.Bottom;

            if (PlacingType == ToolBarRendererPlacingType.Horizontal)
            {
                // When the area cannot fit even one cell with its margins, every cell goes to the
                // left edge and the cells stack down in a single column.
                if (itemsArea.Width - itemsArea.X <= fullPosotionX - currentPosition.X)
                {
                    retVal.X = itemsArea.X;
                    retVal.Y = currentPosition.Y;

                    retVal.X += (int)CellMargin.Left;

                    nextPosition.X = retVal.X;
                    nextPosition.Y = retVal.Y + CellHeight + (int)CellMargin.Bottom;
                }
                else
                {
                    // A cell that would cross the right edge wraps to a new row at the left, below
                    // the current row plus both vertical margins.
                    if (fullPosotionX > itemsArea.Width + itemsArea.X)
                    {
                        retVal.X = itemsArea.X;
                        retVal.Y = (int)fullPosotionY;
                    }
                    else
                    {
                        retVal = currentPosition;
                    }

                    retVal.X += (int)CellMargin.Left;

                    nextPosition.X = retVal.X + CellWidth + (int)CellMargin.Right;
                    nextPosition.Y = retVal.Y;
                }
            }
            else if (PlacingType == ToolBarRendererPlacingType.Vertical)
            {
                // Wrapping to a new column compares the cell's bottom with itemsArea.Height only,
                // and the new column's x already includes the horizontal margins.
                if (fullPosotionY > itemsArea.Height)
                {
                    retVal.Y = itemsArea.Y;
                    retVal.X = (int)fullPosotionX;
                }
                else
                {
                    retVal = currentPosition;
                }
                retVal.Y += (int)CellMargin.Top;

                nextPosition.X = retVal.X;
                nextPosition.Y = retVal.Y + CellHeight + (int)CellMargin.Bottom;
            }

            return retVal;
        }
    }
}
