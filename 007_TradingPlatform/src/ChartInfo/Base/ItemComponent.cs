/*
 * Provides the shared drawing pipeline for chart info panels that show ItemColumn label and value
 * pairs. Draw filters the columns, lets the subclass size Bounds, paints the background, then
 * walks the remaining items from the point given by OffsetX. It passes a running left and top
 * cursor by reference into DrawItem, so each subclass decides whether items flow across or down.
 * Each colour setter also builds the matching solid brush, so BRUSHLABEL, BRUSHVALUE and brushBAR
 * stay null until LabelColor, ValueColor and BackColor are assigned. The constructor calls the
 * virtual Init, so a subclass Init runs before that subclass's constructor body.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using ChartInfo.Common;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using static ChartInfo.Text.TextLiterals;

namespace ChartInfo.Base
{
    /// <summary>
    /// Implement base item component functional
    /// </summary>
    abstract class ItemComponent : Rectanglenator, IInfoComponent
    {
        private Rectangle _bounds;
        private bool _hover;
        private bool _shortMode;
        private bool _hideNAValues;
        private Font _labelFont;
        private Font _valueFont;
        private Color _labelColor;
        private Color _valueColor;
        private Color _backColor;
        protected Brush BRUSHLABEL;
        protected Brush BRUSHVALUE;
        protected Brush brushBAR;
        protected StringFormat textFormat;

        protected abstract int LABEL_INDENT { get; }

        public Rectangle Bounds
        {
            get
            {
                return _bounds;
            }
            set
            {
                _bounds = value;
            }
        }

        public bool Hover { get => _hover; set => _hover = value; }

        public bool ShortMode { get => _shortMode; set => _shortMode = value; }

        public bool HideNAValues { get => _hideNAValues; set => _hideNAValues = value; }
        /// <summary>
        /// One row is the value font's line height plus 2 pixels, e.g. a font Height of 13 gives
        /// rows of 15.
        /// </summary>
        protected int RowHeight => ValueFont.Height + 2;

        public virtual Font LabelFont { get => _labelFont; set => _labelFont = value; }

        public virtual Font ValueFont { get => _valueFont; set => _valueFont = value; }

        public Color LabelColor
        {
            get => _labelColor;
            set
            {
                _labelColor = value;
                BRUSHLABEL = new SolidBrush(value);
            }
        }

        public Color ValueColor
        {
            get => _valueColor; set
            {
                _valueColor = value;
                BRUSHVALUE = new SolidBrush(value);
            }
        }

        public Color BackColor
        {
            get => _backColor;
            set
            {
                _backColor = value;
                brushBAR = new SolidBrush(value);
            }
        }

        public ItemComponent()
        {
            // NoWrap with ellipsis trimming keeps each label or value on one line and ends
            // overflowing text with an ellipsis inside its rectangle.
            textFormat = new StringFormat
            {
                FormatFlags = StringFormatFlags.NoWrap,
                Trimming = StringTrimming.EllipsisCharacter
            };

            Init();
        }

        public virtual void Draw(Graphics g, ChartWindow w, List<ItemColumn> values)
        {
            // Filtering comes first so sizing and drawing see the same list, and bounds are
            // computed before the background because subclasses paint the background from Bounds.
            List<ItemColumn> sortedItems = RemoveUnusedItems(values);
            OnCalculateBounds(g, w, sortedItems);
            OnDrawBackground(g, w);

            Point offsetCenter = OffsetX(w);
            int curLeft = offsetCenter.X;
            int curTop = offsetCenter.Y;

            foreach (ItemColumn item in sortedItems)
            {
                DrawItem(g, item, ref curLeft, ref curTop, w);
            }
        }

        /// <summary>
        /// Draws component's body (background)
        /// </summary>
        protected virtual void OnDrawBackground(Graphics g, ChartWindow w)
        {

        }

        /// <summary>
        /// Recalculates component bounds
        /// </summary>
        protected abstract void OnCalculateBounds(Graphics g, ChartWindow w, List<ItemColumn> values);

        /// <summary>
        /// Draw item
        /// </summary>
        protected abstract void DrawItem(Graphics g, ItemColumn item,
            ref int curLeft, ref int curTop, ChartWindow w);

        protected virtual int MeasureTextLabelWidth(ItemColumn item, Graphics g)
        {
            // The label is measured with ValueFont, not LabelFont, then LABEL_INDENT is added
            // after truncation, e.g. 42.7 with an indent of 5 gives 47.
            return (int)g.MeasureString(item.GetLabel(ShortMode), ValueFont).Width + LABEL_INDENT;
        }

        protected virtual int CalcWidthOfValues(ItemColumn item, Graphics g)
        {
            // A fixed 10-pixel gap follows the measured value text.
            return (int)g.MeasureString(item.FormattedValue, ValueFont).Width + 10;
        }

        /// <summary>
        /// Init component
        /// </summary>
        public virtual void Init() { }

        /// <summary>
        /// Gets the point where drawing of the items starts
        /// </summary>
        protected virtual Point OffsetX(ChartWindow w)
        {
            // Items start 3 pixels right of the left edge, at the top edge.
            return new Point(Bounds.X + 3, Bounds.Y);
        }

        protected virtual List<ItemColumn> RemoveUnusedItems(List<ItemColumn> v)
        {
            // With HideNAValues set, columns whose formatted text equals NO_VALUE_LABEL are
            // dropped as well as hidden ones.
            if (!HideNAValues)
            {
                return v
                    .Where(c => c.Visible)
                    .ToList();
            }
            else
            {
                return v
                .Where(c => c.Visible)
                .Where(c => c.FormattedValue != NO_VALUE_LABEL)
                .ToList();
            }
        }

        /// <summary>
        /// Returns Rectangle.Empty when r starts at or past the client's right edge, and callers
        /// treat that as a signal to stop drawing the item. Otherwise only the width is trimmed so
        /// r ends at that edge, e.g. Left 950 and Width 100 with Right 1000 becomes Width 50;
        /// height and left side are never changed.
        /// </summary>
        protected static Rectangle CheckRectFitsToChart(Rectangle r, ChartWindow w)
        {
            if (r.Left >= w.ClientRectangle.Right) return Rectangle.Empty;
            if (r.Right > w.ClientRectangle.Right)
                r.Width = w.ClientRectangle.Right - r.Left; // cropping width size down
            return r;
        }
    }
}
