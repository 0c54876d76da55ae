// The price-targets drawing's measurements are src/_/PriceTargetsView.cs (PriceTargetsView with its line layout Coordinates); PriceTargetsToolView names
// them PriceTargetsView/Coordinates and calls them by readable names (forwarded below). Their area 너냛 is absent:
// written from PriceTargetsView's calls and the view's reads.
global using PriceTargetsView = 너.PriceTargetsView;
global using Coordinates = 너.Coordinates;
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace 너
{
    partial class PriceTargetsView
    {
        public bool IsInitialized() => 낿();

        public void Initialize(ChartWindow window, ChartRendererDrawingAdvancedParams param) => 낿(window, param);

        public void Update(Coordinates coordinates) => 낿(coordinates);

        public string LabelUpperText => 낒낣냳;

        public string LabelMiddleText => 낒낣넋;

        public string LabelLowerText => 낒낣냍;
    }

    /// <summary>One target area: the box between the entry line and a target line; once the price reaches the target,
    /// the part from the entry bar to the hit bar (drawn over it) and an arrow from the entry to the hit.</summary>
    class 너냛
    {
        private bool hit;

        public Rectangle TargetRectangle { get; private set; }

        public Rectangle CrossRectangle { get; private set; }

        public (PointF Start, PointF End) Arrow { get; private set; }

        /// <summary>The box from its top-left to its bottom-right corner; no hit yet.</summary>
        internal void 낿(PointF topLeft, PointF bottomRight)
        {
            TargetRectangle = Rectangle.Round(RectangleF.FromLTRB(topLeft.X, topLeft.Y, bottomRight.X, bottomRight.Y));
            CrossRectangle = Rectangle.Empty;
            hit = false;
        }

        /// <summary>The target was hit: the box's part between the entry bar and the hit bar.</summary>
        internal void 낿(int entryX, int hitX)
        {
            CrossRectangle = new Rectangle(Math.Min(entryX, hitX), TargetRectangle.Y, Math.Abs(hitX - entryX), TargetRectangle.Height);
            hit = true;
        }

        internal void 낒(PointF entry, PointF hit) => Arrow = (entry, hit);

        /// <summary>Whether the target was hit (the trade closed there).</summary>
        internal bool 낿() => hit;

        public bool LimitationsReached() => 낿();
    }
}
