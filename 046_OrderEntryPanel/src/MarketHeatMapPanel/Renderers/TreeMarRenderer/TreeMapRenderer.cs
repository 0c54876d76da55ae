/*
 * Lays out heat map items as a squarified treemap and draws them. TreeMapRenderer rebuilds the
 * layout only when a redraw is allowed or nothing was laid out yet. It sorts items by absolute
 * value if allowed, turns each visible, non-NaN, non-zero value into its share of the padded
 * drawing area, and passes those areas to TreeMapCalculator. The calculator keeps taking rows from
 * the front of the area list, choosing row length by the worst aspect ratio, lays each row along
 * the shorter side of the free space and shrinks that space. Rectangles come back in input order,
 * so rectangles[i] belongs to goodValues[i].
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using MarketHeatMapPanel.Renderers.Common;

namespace MarketHeatMapPanel.Renderers.TreeMarRenderer
{
    /// <summary>
    /// Holds the remaining free space. setX and setY move the left or top edge and keep the right
    /// and bottom edges fixed, e.g. X=0, Width=100, setX(30) gives X=30, Width=70.
    /// </summary>
    struct SubRectangle
    {
        public Rectangle rect;

        public SubRectangle(Rectangle rect)
        {
            this.rect = rect;
        }

        public void setX(int x)
        {
            rect.Width -= x - rect.X;
            rect.X = x;
        }

        public void setY(int y)
        {
            rect.Height -= y - rect.Y;
            rect.Y = y;
        }

        /// <summary>
        /// Returns the shorter side, which is the side each new row is laid along.
        /// </summary>
        public int getWidth()
        {
            return System.Math.Min(rect.Width, rect.Height);
        }
    }

    static class TreeMapCalculator // Calculate layout of treemap elements.
    {
        /// <summary>
        /// The values list is consumed: buildRow removes entries from the caller's own list, so it
        /// is empty on return. The do-while reads values[0] before checking, so an empty list
        /// throws ArgumentOutOfRangeException; the renderer calls this only when size has entries.
        /// </summary>
        public static List<Rectangle> Calculate(List<double> values, Rectangle tempArea)
        {
            SubRectangle subRect = new SubRectangle(tempArea);
            List<Rectangle> layout = new List<Rectangle>();
            do
            {
                List<double> currentRow = buildRow(ref values, ref subRect);
                layoutRow(currentRow, ref subRect, ref layout);
            }
            while (values.Count > 0);

            return layout;
        }

        private static void layoutRow(List<double> row, ref SubRectangle tempArea, ref List<Rectangle> layout)
        {
            Rectangle _subRect = tempArea.rect; // current area that will fill by rows
            var right = tempArea.rect.Right; // right border of free space
            var bottom = tempArea.rect.Bottom; // bottom border of free space

            if (tempArea.rect.Width < tempArea.rect.Height) // height vertically splices
            {
                // Row thickness is the row's total area divided by the side it spans, rounded up,
                // e.g. areas 600 and 400 across width 50 give height 20. A row reaching or passing
                // the bottom is clamped to end at the bottom.
                double height = System.Math.Ceiling(row.Sum() / tempArea.rect.Width);
                if (_subRect.Y + height >= bottom)
                    height = bottom - _subRect.Y;

                for (int i = 0; i < row.Count; ++i)
                {
                    double width = System.Math.Ceiling(row[i] / height);
                    // The last element, or one that would overflow, is stretched to the right
                    // edge, so rounding up never leaves a gap or spills past the free space.
                    if ((_subRect.X + width > right) || (i + 1 == row.Count))
                        width = right - _subRect.X;

                    layout.Add(new Rectangle() { X = _subRect.X, Y = _subRect.Y, Width = (int)System.Math.Ceiling(width), Height = (int)System.Math.Ceiling(height) });
                    _subRect.X += (int)System.Math.Ceiling(width);
                }
                // The free space's top edge moves below the finished row.
                tempArea.setY(_subRect.Y + (int)System.Math.Ceiling(height));
            }
            else
            {
                // The free space is at least as wide as it is high, so the row becomes a column
                // spanning the height, and the free space's left edge then moves past it.
                double width = System.Math.Ceiling(row.Sum() / tempArea.rect.Height); // get row width from area width and sum of values in the row
                if (_subRect.X + width >= right)
                    width = right - _subRect.X;

                for (int i = 0; i < row.Count; ++i) // builds every element into row
                {
                    double height = System.Math.Ceiling(row[i] / width); // values array encapsulates element`s square
                    if ((_subRect.Y + height > bottom) || (i + 1 == row.Count))
                        height = bottom - _subRect.Y; // calculate height from row height and elements area. if overflow inside, height = element_area / row_width

                    layout.Add(new Rectangle() { X = _subRect.X, Y = _subRect.Y, Width = (int)System.Math.Ceiling(width), Height = (int)System.Math.Ceiling(height) });
                    _subRect.Y += (int)System.Math.Ceiling(height);
                }
                tempArea.setX(_subRect.X + (int)System.Math.Ceiling(width));
            }
        }
   
        /// <summary>
        /// Always takes the first value, then keeps adding the next one while that lowers the worst
        /// aspect ratio. When a candidate does not help, it stays in values for the next row. For
        /// example, at width 10, worst([40]) is 2.5 and worst([40,40]) is 1.6, so the second 40
        /// joins the row.
        /// </summary>
        private static List<double> buildRow(ref List<double> values, ref SubRectangle subRect)
        {
            List<double> row = new List<double>() { values[0] };
            values.RemoveAt(0);
            if (values.Count == 0)
                return row;

            List<double> goodRow = new List<double>();
            goodRow.AddRange(row);
            int width = subRect.getWidth();

            while (true)
            {
                goodRow.Add(values[0]);
                if (worst(row, width) <= worst(goodRow, width))
                    break;

                row = new List<double>();
                row.AddRange(goodRow);
                values.RemoveAt(0);
                if (values.Count == 0)
                    break;
            }
            return row;
        }

        /// <summary>
        /// Returns the largest aspect ratio of a row of areas laid along side w, where 1 means
        /// every element is square. A zero area would divide by zero, which the renderer avoids by
        /// skipping zero values.
        /// </summary>
        private static double worst(List<double> row, int w)
        {
            double rmax = System.Linq.Enumerable.Max(row);
            double rmin = System.Linq.Enumerable.Min(row);
            double s = row.Sum();

            double s2 = s * s;
            double w2 = w * w;
            return System.Math.Max((w2 * rmax) / s2, s2 / (w2 * rmin));
        }
    };
    class TreeMapRenderer : BaseHeatMapViewRenderer
    {
        /// <summary>
        /// The layout is rebuilt when a redraw is allowed, or when the last pass placed no items.
        /// </summary>
        private bool NeedRedraw => AllowRedraw || this.goodValues.Count == 0;

        /// <summary>
        /// Kept parallel to rectangles: the item at index i is drawn in rectangles[i].
        /// </summary>
        private readonly List<BaseHeatMapViewItem> goodValues;
        private List<Rectangle> rectangles;

        /// <summary>
        /// These bounds feed the background colors. They include zero-valued items, which are
        /// counted before the zero check, but exclude NaN and hidden items.
        /// </summary>
        private double max;
        private double min;

        public TreeMapRenderer(INativeWindow window) : base(window)
        {
            this.goodValues = new List<BaseHeatMapViewItem>();
            this.rectangles = new List<Rectangle>();
            this.max = double.MinValue;
            this.min = double.MaxValue;
        }

        internal override void AddCell(DataContainer container)
        {
            this.AddCell(new TreeMapRendererItem(container));
        }

        protected override void DrawBitmap(System.Drawing.Graphics gr)
        {
            var backgroundRectangle = new Rectangle(0, 0, Bounds.Width, Bounds.Height);
            this.DrawBackGround(gr, backgroundRectangle);

            // The treemap area is the bounds minus Padding on every side.
            var rectangle = new Rectangle((int)Padding.Left, (int)Padding.Top, backgroundRectangle.Width - (int)(Padding.Right + Padding.Left), backgroundRectangle.Height - (int)(Padding.Bottom + Padding.Top));

            if (Items.Any())
            {
                if (NeedRedraw)
                {
                    var items = Items.ToList();
                    var size = new List<double>();
                    this.rectangles.Clear();
                    this.goodValues.Clear();
                    this.max = double.MinValue;
                    this.min = double.MaxValue;

                    // Sorting is by descending absolute value, so the largest cells are placed
                    // first.
                    if (AllowSortCells)
                        items.Sort((l, r) => Math.Abs(((BaseHeatMapViewItem)r).GetValue()).CompareTo(Math.Abs(((BaseHeatMapViewItem)l).GetValue())));

                    // NaN counts as zero and other values count by magnitude, so a negative change
                    // gets area by its size.
                    var sum = items.Sum(e => { var v = ((BaseHeatMapViewItem)e).GetValue(); return double.IsNaN(v) ? 0 : Math.Abs(v); });

                    foreach (var item in items)
                    {
                        if (item is not BaseHeatMapViewItem value || !item.Visible)
                            continue;

                        var val = value.GetValue();

                        if (double.IsNaN(val))
                        {
                            value.ClientRectangle = Rectangle.Empty;
                            continue;
                        }

                        min = Math.Min(min, val);
                        max = Math.Max(max, val);

                        // Zero-valued items get no cell, since a zero area would break the aspect
                        // ratio maths.
                        if (val == 0)
                        {
                            value.ClientRectangle = Rectangle.Empty;
                            continue;
                        }

                        value.IsUserVisible = true;
                        this.goodValues.Add(value);

                        // Each item's area is its share of the total, e.g. value 5 of sum 20 in a
                        // 400×300 area gives 0.25 × 120000 = 30000.
                        size.Add((Math.Abs(val) / sum) * rectangle.Width * rectangle.Height);
                    }

                    if (size.Any())
                    {
                        this.rectangles = TreeMapCalculator.Calculate(size, rectangle);
                    }
                }


                // This loop runs on every paint, even when the layout is reused, so cell bounds
                // and colors always follow the current CellMargin and the stored min and max.
                for (int i = 0; i < this.goodValues.Count; i++)
                {
                    var item = this.goodValues[i];

                    if (this.rectangles.Count < i) break;

                    var r = this.rectangles[i];
                    item.CalcClientRectangle(r.X + (int)CellMargin.Left, r.Y + (int)CellMargin.Top, r.Width - ((int)CellMargin.Left + (int)CellMargin.Right), r.Height - ((int)CellMargin.Top + (int)CellMargin.Bottom), gr);
                    item.Background = this.GetElementBackgroundColor(item.GetValue(), this.min, this.max);
                    item.Draw(gr);
                }
            }
            base.DrawBitmap(gr);
            // Clearing AllowRedraw makes later paints reuse the stored layout until a redraw is
            // allowed again.
            AllowRedraw = false;
        }

        public override void OnResize()
        {
            base.OnResize();
            // The bitmap is repainted so the cells follow the new Bounds.
            Redraw();
        }
    }
}
