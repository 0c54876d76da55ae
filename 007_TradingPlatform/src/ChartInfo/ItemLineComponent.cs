/*
 * Draws the items as one horizontal strip, each a label followed by its value, on a rounded
 * background. Label and value widths are clamped to 10–300 pixels, and each value width also goes
 * through a HorizontalMemoryAllocator keyed by column id. A value column therefore never shrinks
 * until a font change clears the allocator. OnCalculateBounds sets only width and height;
 * subclasses set the position. The base constructor runs Init, whose font assignments call
 * InitAllocator before labelAllocator exists, so that call must tolerate null.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using ChartInfo.Base;
using DrawingHelpers;
using ChartInfo.Common;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using static ChartInfo.Text.TextLiterals;
using PluginResources = TradingPlatform.PresentationLayer.Plugins.Resources;

namespace ChartInfo
{
    internal class ItemLineComponent : ItemComponent
    {
        private Brush BRUSHTEXT;
        private Brush BRUSHACCENT;
        private HorizontalMemoryAllocator labelAllocator;

        protected override int LABEL_INDENT => 1;

        public override Font LabelFont
        {
            get
            {
                return base.LabelFont;
            }

            set
            {
                base.LabelFont = value;
                InitAllocator();
            }
        }

        public override Font ValueFont
        {
            get
            {
                return base.ValueFont;
            }

            set
            {
                base.ValueFont = value;
                InitAllocator();
            }
        }

        public ItemLineComponent()
        {
            labelAllocator = new HorizontalMemoryAllocator();
        }

        public void InitAllocator()
        {
            labelAllocator?.Init();
        }

        protected override void OnDrawBackground(Graphics g, ChartWindow w)
        {
            Rectangle r = new();
            Point offsetCenter = OffsetX(w);
            r.Location = offsetCenter;
            // The background starts at OffsetX, 3 pixels in, and is 4 pixels narrower than Bounds.
            r.Width = (Bounds.Width - 4);
            r.Height = Bounds.Height;
            GraphicsDrawingExtensions.DrawRoundedRectangle(g, r, 7, backGround, brushBAR, Color.Empty, null, false, null, null, false, false, 2);
        }

        protected override void DrawItem(Graphics g, ItemColumn item, ref int curLeft,
            ref int curTop, ChartWindow w)
        {
            Rectangle r = new();

            // Text sits 4 pixels below the cursor row (−1 + 5).
            r.Y = curTop - 1 + 5;
            r.X = curLeft;
            r.Width = MeasureTextLabelWidth(item, g);
            r.Height = RowHeight;

            r = CheckRectFitsToChart(r, w);

            if (r.IsEmpty)
                return;

            g.DrawString(item.GetLabel(ShortMode), LabelFont, BRUSHLABEL, r, textFormat);

            // If the label was trimmed at the chart edge, the value starts exactly at that edge
            // and CheckRectFitsToChart returns Empty, so the value is skipped.
            curLeft += r.Width;
            r.X = curLeft;
            r.Width = CalcWidthOfValues(item, g);

            r = CheckRectFitsToChart(r, w);

            if (r.IsEmpty)
                return;

            // curTop is never advanced, so every item stays on the same line.
            DrawValues(g, item, ref curLeft, ref curTop, r);
        }

        protected override Point OffsetX(ChartWindow w)
        {
            return base.OffsetX(w);
        }

        protected override void OnCalculateBounds(Graphics g, ChartWindow w, List<ItemColumn> v)
        {
            Rectangle r = Bounds;

            int itemLength = 0;
            Rectangle clipRect;

            foreach (ItemColumn item in v)
            {
                // This uses the same clamped and remembered widths as DrawItem, and measuring also
                // registers each value width with the allocator.
                itemLength += MeasureItemWidth(g, item);
            }

            clipRect = w.ClientRectangle;

            itemLength += 10; // add padding

            // Example: items totalling 380 plus 10 padding in an 800-wide client give a width of
            // 390 − 4 = 386.
            if (itemLength > clipRect.Width)
            {
                itemLength = clipRect.Width;
            }

            // Height comes from the truncated ValueFont.Size plus 10, e.g. 18 for size 8, not from
            // RowHeight.
            r.Height = (int)ValueFont.Size + 10;
            r.Width = Math.Min(clipRect.Width, itemLength) - 4;

            Bounds = r;
        }

        protected override int MeasureTextLabelWidth(ItemColumn item, Graphics g)
        {
            int labelWidth = base.MeasureTextLabelWidth(item, g);

            return Clamp(labelWidth);
        }

        protected override int CalcWidthOfValues(ItemColumn item, Graphics g)
        {
            int valuesWidth = base.CalcWidthOfValues(item, g);
            return GetColumnWidth(item.Id, valuesWidth);
        }

        public override void Init()
        {
            LabelFont = PluginResources.Fonts.UbuntuMedium8;
            ValueFont = PluginResources.Fonts.UbuntuMedium8;
            BRUSHTEXT = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            ;
            BRUSHACCENT = new SolidBrush(Application.Instance.Themes.SelectedTheme.AccentTextColor);
            ;
        }

        protected void DrawValues(Graphics g, ItemColumn item, ref int curLeft, ref int curTop, Rectangle r)
        {
            g.DrawString(item.FormattedValue, ValueFont, BRUSHVALUE, r, textFormat);
            curLeft += CalcWidthOfValues(item, g);
        }

        private int MeasureItemWidth(Graphics g, ItemColumn item)
        {
            int labelWidth = MeasureTextLabelWidth(item, g);
            int valueWidth = CalcWidthOfValues(item, g);

            return labelWidth + valueWidth;
        }

        private int GetColumnWidth(string id, int width)
        {
            width = Clamp(width);
            return labelAllocator.Allocate(id, width);
        }

        private static int Clamp(int width)
        {
            // Example: Clamp(4) gives 10 and Clamp(500) gives 300.
            return Math.Min(Math.Max(width, 10), 300);
        }
    }
}
