/*
 * Holds one intersection line of a volume profile: its rectangle, point, price, state and drawing
 * tools. Intersect tests whether that price falls inside a price range.
 */
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Drawings;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils
{
    public class IntersectionInfo : IDisposable
    {
        public RectangleF Rectangle;
        public IntersectionLineTypeState Type;
        public POCIntersectionState State;
        public PointF IntersectionPoint;
        public double Price;
        public Brush Brush;
        public Pen Pen;
        public Pen BorderPen;

        public bool Intersect(double min, double max)
        {
            // Both bounds are inclusive.
            return Price >= min && Price <= max;
        }

        public void Dispose()
        {
            Brush = null;
            Pen = null;
            BorderPen = null;
        }
    }
}
