/*
 * Draws a box of label/value pairs for the options analyser chart, either as one horizontal strip
 * or as a vertical two-column table. The caller sets colors, font, padding and mode, then calls
 * Draw on each paint; ChangeValue, ChangeVisibility and ChangeValueColor update items by key
 * between paints. Color setters turn colors into brushes and a pen, and GetBrushes picks an item's
 * own brush or the renderer default. The three Rectangle fields are reused by each Draw and reset
 * there.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.OptionsAnalyserChart
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.ComponentModel;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart;
    using System;
    using System.Linq;
    using System.Drawing;
    using System.Collections.Generic;

    public partial class SimpleInfoWindowRenderer
    {
        /// <summary>
        /// Horizontal selects the single-row layout; any other value draws the vertical table.
        /// </summary>
        private SimpleInfoWindowRendererMode _mode;
        private Rectangle _labelRect;
        private Rectangle _valueRect;
        private Rectangle _borderRect;
        private StringFormat _sfLabel;
        private StringFormat _sfValue;
        /// <summary>
        /// The constructor stores the caller's list as given, so later changes to that list show up
        /// in the next Draw.
        /// </summary>
        private List<SimpleInfoWindowItem> _infoItems;
        private Color _itemDefaultLabelColor;
        /// <summary>
        /// Fallback brush used by GetBrushes for items whose own color was left at default.
        /// </summary>
        internal Brush ItemDefaultLabelBrush;
        private Color _itemDefaultValueColor;
        internal Brush ItemDefaultValueBrush;
        private Color _backgroundColor;
        internal Brush BackgroundBrush;
        private Color _borderColor;
        internal Pen BorderPen;
        private Font _font;
        /// <summary>
        /// Used only by the horizontal layout, where it is added to each item's measured text
        /// width.
        /// </summary>
        private int _itemLeftPadding;
        private int _itemRightPadding;
        /// <summary>
        /// Row height of the horizontal strip; the vertical layout uses a fixed 14-pixel row
        /// instead.
        /// </summary>
        private int _height;

        public SimpleInfoWindowRendererMode Mode
        {
            get => _mode;
            set => _mode = value;
        }

        public List<SimpleInfoWindowItem> InfoItems
        {
            get => _infoItems;
            private set => _infoItems = value;
        }

        public Color ItemDefaultLabelColor
        {
            get => _itemDefaultLabelColor;
            set
            {
                _itemDefaultLabelColor = value;
                ItemDefaultLabelBrush  = new SolidBrush(_itemDefaultLabelColor);
            }
        }

        public Color ItemDefaultValueColor
        {
            get => _itemDefaultValueColor;
            set
            {
                _itemDefaultValueColor = value;
                ItemDefaultValueBrush  = new SolidBrush(_itemDefaultValueColor);
            }
        }

        public Color BackgroundColor
        {
            get => _backgroundColor;
            set
            {
                _backgroundColor = value;
                BackgroundBrush  = new SolidBrush(_backgroundColor);
            }
        }

        public Color BorderColor
        {
            get => _borderColor;
            set
            {
                _borderColor = value;
                BorderPen    = new Pen(_borderColor);
            }
        }

        public Font Font
        {
            get => _font;
            set => _font = value;
        }

        public int ItemLeftPadding
        {
            get => _itemLeftPadding;
            set => _itemLeftPadding = value;
        }

        public int ItemRightPadding
        {
            get => _itemRightPadding;
            set => _itemRightPadding = value;
        }

        public int Height
        {
            get => _height;
            set => _height = value;
        }


        public SimpleInfoWindowRenderer(List<SimpleInfoWindowItem> items)
        {
            InfoItems = items;
            _valueRect   = new Rectangle();
            _labelRect   = new Rectangle();
            _borderRect  = new Rectangle();
            // Value text sits at the left of its cell and label text at the right, so each label
            // hugs its value; only the horizontal layout uses these formats.
            _sfValue     = new StringFormat { Alignment     = StringAlignment.Near,  LineAlignment = StringAlignment.Center };
            _sfLabel     = new StringFormat { Alignment = StringAlignment.Far, LineAlignment = StringAlignment.Center };
        }

        public void Draw(Graphics gr, Point startPoint, Rectangle limitRect)
        {
            // Single-row layout: measure every visible item, draw one background spanning them
            // all, then place cells left to right. limitRect is not consulted here.
            if (Mode == SimpleInfoWindowRendererMode.Horizontal)
            {
                _valueRect.Location = startPoint;
                _labelRect.Location = startPoint;
                _borderRect.Location = startPoint;
                // The rectangles keep their state between calls, so widths are reset before
                // summing.
                _valueRect.Width = 0;
                _borderRect.Width = 0;
                _labelRect.Width = 0;
                _valueRect.Height = Height;
                _borderRect.Height = Height;
                _labelRect.Height = Height;
                for (int i = 0; i < InfoItems.Count; ++i)
                {
                    if (InfoItems[i].Visible)
                    {
                        SimpleInfoWindowItem c;
                        c = InfoItems[i];
                        SizeF s = gr.MeasureString(InfoItems[i].Label, Font);
                        // Widths are stored on the item so the drawing pass below reuses them
                        // without measuring again; ItemLeftPadding ends up to the left of the
                        // right-aligned label text.
                        c.LabelWidth = (int)s.Width + ItemLeftPadding;

                        c = InfoItems[i];
                        s = gr.MeasureString(InfoItems[i].Value, Font);
                        c.ValueWidth = (int)s.Width + ItemRightPadding;

                        // Here _valueRect is the background box, and its width is the sum of all
                        // visible cells.
                        _valueRect.Width += InfoItems[i].LabelWidth + InfoItems[i].ValueWidth;
                    }
                }

                ChartPaintHelper.DrawFilledRectangleByPoints(gr, _valueRect, 10, string.Empty, BackgroundBrush, Color.Empty, BorderPen, false, null, Font);
                for (int i = 0; i < InfoItems.Count; ++i)
                {
                    if (!InfoItems[i].Visible)
                        continue;

                    // _borderRect still holds the previous item's value cell (width 0 at the
                    // start), so each label begins where the last value ended. Example: start X
                    // 100, label width 40 and value width 30 give a label from 100 to 140, a value
                    // from 140 to 170, and the next label at 170.
                    _labelRect.X = _borderRect.Right;
                    _labelRect.Width = InfoItems[i].LabelWidth;

                    _borderRect.X = _labelRect.Right;
                    _borderRect.Width = InfoItems[i].ValueWidth;

                    Brush labelBrush;
                    Brush valueBrush;
                    GetBrushes(InfoItems[i], out labelBrush, out valueBrush);

                    gr.DrawString(InfoItems[i].Label, Font, labelBrush, _labelRect, _sfLabel);
                    gr.DrawString(InfoItems[i].Value, Font, valueBrush, _borderRect, _sfValue);
                }

                return;
            }


            // Vertical table with one row per visible item: the label column is as wide as the
            // widest label, the value column as wide as the widest value, with 5-pixel padding
            // around and between columns.
            int padding = 5;
            int itemHeight = 14;

            // These start at the lowest int so the first visible item sets each maximum.
            int maxLabelWidth = Int32.MinValue;
            int maxValueWidth = Int32.MinValue;
            int itemsCount = 0;

            for(int i = 0; i < InfoItems.Count; ++i)
            {
                if (InfoItems[i].Visible)
                {
                    itemsCount++;

                    maxLabelWidth = Math.Max(maxLabelWidth, (int)gr.MeasureString(InfoItems[i].Label, Font).Width);
                    maxValueWidth = Math.Max(maxValueWidth, (int)gr.MeasureString(InfoItems[i].Value, Font).Width);
                }
            }

            int x = startPoint.X;
            int y = startPoint.Y;

            _valueRect.Location = new Point(x, y);
            // Example: a widest label of 50, a widest value of 30 and three visible items give a
            // width of 15 + 80 = 95 and a height of 10 + 42 = 52.
            _valueRect.Width = 3 * padding + maxLabelWidth + maxValueWidth;
            _valueRect.Height = 2 * padding + itemsCount * itemHeight;

            // An empty limitRect means no clamping. Otherwise the box moves left and up just
            // enough to end at the limit's right and bottom edges; for example, a right edge of
            // 250 against a limit of 200 shifts X left by 50. It is never moved right or down.
            if (!limitRect.IsEmpty)
            {
                if (_valueRect.Right > limitRect.Right)
                {
                    _valueRect.X = _valueRect.X - (_valueRect.Right - limitRect.Right);
                }

                if (_valueRect.Bottom > limitRect.Bottom)
                {
                    _valueRect.Y = _valueRect.Y - (_valueRect.Bottom - limitRect.Bottom);
                }
            }

            int startLabelX = _valueRect.Location.X + padding;
            int startValueX = startLabelX + maxLabelWidth + padding;
            int startY = _valueRect.Location.Y + padding;

            ChartPaintHelper.DrawFilledRectangleByPoints(gr, _valueRect, 10, string.Empty, BackgroundBrush, Color.Empty, BorderPen, false, null, Font);
            for (int i = 0; i < InfoItems.Count; ++i)
            {
                if (!InfoItems[i].Visible)
                    continue;

                // Once the background is drawn, _valueRect is reused as the label cell and
                // _labelRect as the value cell of the current row.
                _valueRect.X = startLabelX;
                _valueRect.Width = maxLabelWidth;
                _valueRect.Y = startY;
                _valueRect.Height = itemHeight;
                
                _labelRect.X = startValueX;
                _labelRect.Width = maxValueWidth;
                _labelRect.Y = startY;
                _labelRect.Height = itemHeight;

                Brush labelBrush;
                Brush valueBrush;
                GetBrushes(InfoItems[i], out labelBrush, out valueBrush);

                gr.DrawString(InfoItems[i].Label, Font, labelBrush, _valueRect, Utils.StringFormatNearCenter);
                gr.DrawString(InfoItems[i].Value, Font, valueBrush, _labelRect, Utils.StringFormatNearCenter);

                // Rows advance by the fixed height, whatever Height or the font size is.
                startY += itemHeight;
            }
        }

        internal void ChangeValue(string key, string value)
        {
            // Only the first item with a matching key is changed; an unknown key is ignored.
            SimpleInfoWindowItem item = InfoItems.FirstOrDefault(x => x.Key == key);
            if (item != null)
            {
                item.Value = value;
            }
        }

        internal void ChangeVisibility(string key, bool visible)
        {
            SimpleInfoWindowItem item = InfoItems.FirstOrDefault(x => x.Key == key);
            if (item != null)
            {
                item.Visible = visible;
            }
        }

        internal void ChangeValueColor(string key, Color value)
        {
            SimpleInfoWindowItem item = InfoItems.FirstOrDefault(x => x.Key == key);
            // The colors are compared first because the ValueColor setter creates a new brush each
            // time.
            if (item != null && item.ValueColor != value)
            {
                item.ValueColor = value;
            }
        }

        private void GetBrushes(SimpleInfoWindowItem item, out Brush labelBrush, out Brush valueBrush)
        {
            // A color that was never set stays default(Color), which marks the item as using the
            // renderer's default brush.
            if (item.LabelColor == default(Color))
            {
                labelBrush = ItemDefaultLabelBrush;
            }
            else
            {
                labelBrush = item.LabelBrush;
            }

            if (item.ValueColor == default(Color))
            {
                valueBrush = ItemDefaultValueBrush;
            }
            else
            {
                valueBrush = item.ValueBrush;
            }
        }
    }
}
