// Chart centre (h/charta): the geometry of the price-targets tool (its view draws what this computes); absent from
// the repository, written from PriceTargetsToolView's calls (its areas in whole pixels, as the view fills them): the entry line and the upper/lower target lines give an
// up area and a down area, each with a label text of its distance from the entry.
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The screen lines of the tool: the entry (middle) line and the starts of the upper and lower lines.</summary>
    public class Coordinates
    {
        public PointF MiddleLineStart { get; set; }

        public PointF MiddleLineEnd { get; set; }

        public PointF UpperLineStart { get; set; }

        public PointF LowerLineStart { get; set; }
    }

    /// <summary>A screen arrow (start to end).</summary>
    public struct TargetArrow
    {
        public PointF Start;

        public PointF End;
    }

    /// <summary>One target area: the rectangle between the entry and the target line, the part beyond the chart's
    /// window when the target lies outside it (then an arrow points to it).</summary>
    public class PriceTargetArea
    {
        public Rectangle TargetRectangle { get; internal set; }

        public Rectangle CrossRectangle { get; internal set; }

        public TargetArrow Arrow { get; internal set; }

        /// <summary>Whether the target lies beyond the window, so the area is cut at its edge.</summary>
        public bool LimitationsReached() => !this.CrossRectangle.IsEmpty;
    }

    public class PriceTargetsView
    {
        private readonly PriceTargetsDataCacheTool tool;
        private RectangleF bounds;
        private bool initialized;

        public PriceTargetsView(PriceTargetsDataCacheTool tool)
        {
            this.tool = tool;
        }

        public PriceTargetArea UpArea { get; } = new PriceTargetArea();

        public PriceTargetArea DownArea { get; } = new PriceTargetArea();

        public string LabelUpperText { get; private set; } = string.Empty;

        public string LabelMiddleText { get; private set; } = string.Empty;

        public string LabelLowerText { get; private set; } = string.Empty;

        public bool IsInitialized() => this.initialized;

        public void Initialize(ChartWindow window, ChartRendererDrawingAdvancedParams param)
        {
            this.bounds = window.ClientRectangle;
            this.initialized = true;
        }

        public void Update(Coordinates c)
        {
            float left = c.MiddleLineStart.X;
            float width = Math.Max(1, c.MiddleLineEnd.X - c.MiddleLineStart.X);
            float entry = c.MiddleLineStart.Y;
            Fill(this.UpArea, left, width, entry, c.UpperLineStart.Y);
            Fill(this.DownArea, left, width, entry, c.LowerLineStart.Y);

            var points = this.tool?.Points;
            if (points != null && points.Length >= 4)
            {
                double entryPrice = points[0][1];
                this.LabelMiddleText = entryPrice.ToString("0.#####");
                this.LabelUpperText = Describe(points[3][1], entryPrice);
                this.LabelLowerText = Describe(points[2][1], entryPrice);
            }
        }

        private static string Describe(double price, double entry)
        {
            double diff = price - entry;
            double percent = entry == 0 ? 0 : diff * 100.0 / entry;
            return $"{price:0.#####} ({diff:+0.#####;-0.#####} / {percent:+0.##;-0.##}%)";
        }

        private void Fill(PriceTargetArea area, float left, float width, float entry, float target)
        {
            float top = Math.Min(entry, target);
            float bottom = Math.Max(entry, target);
            float cutTop = this.bounds.IsEmpty ? top : Math.Max(top, this.bounds.Top);
            float cutBottom = this.bounds.IsEmpty ? bottom : Math.Min(bottom, this.bounds.Bottom);
            area.TargetRectangle = Rectangle.Round(new RectangleF(left, cutTop, width, Math.Max(0, cutBottom - cutTop)));
            if (!this.bounds.IsEmpty && (top < this.bounds.Top || bottom > this.bounds.Bottom))
            {
                bool above = top < this.bounds.Top;
                float edge = above ? this.bounds.Top : this.bounds.Bottom;
                area.CrossRectangle = Rectangle.Round(new RectangleF(left, above ? edge : edge - 6, width, 6));
                float mid = left + width / 2;
                area.Arrow = new TargetArrow { Start = new PointF(mid, above ? edge + 20 : edge - 20), End = new PointF(mid, edge) };
            }
            else
            {
                area.CrossRectangle = Rectangle.Empty;
                area.Arrow = default;
            }
        }
    }
}
