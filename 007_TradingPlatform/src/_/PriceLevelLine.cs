/*
 * Stores one line at a single y value spanning x from xValue to xTo, with its pen, style and
 * price-inversion flag, all in public writable fields.
 */
using System.Drawing;

using TradingPlatform.PresentationLayer.Plugins;

namespace 너
{
    internal class PriceLevelLine
    {
        public PriceLevelLine(double yValue, int xValue, int xTo, Pen pen, 너냑 style, bool doInvertPrice = false)
        {
            this.xValue = xValue;
            this.xTo = xTo;
            this.pen = pen;
            this.style = style;
            // The round trip through decimal throws OverflowException for NaN, infinity or values
            // outside decimal's range, so callers must pass a finite price.
            this.yValue = (double)(decimal)yValue;
            this.doInvertPrice = doInvertPrice;
        }

        public int xValue;

        public int xTo;

        public Pen pen;

        public 너냑 style;

        public double yValue;

        public bool doInvertPrice;
    }
}
