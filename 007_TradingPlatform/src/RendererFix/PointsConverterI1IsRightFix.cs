/*
 * Maps a pixel x to a data x counted back from the client rectangle's right edge, shifted by ww.im
 * - ww.i1 when ww.i1 is below ww.im.
 */
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace RendererFix
{
    internal class PointsConverterI1IsRightFix : PointsCoverterI1IsRight
    {
        public PointsConverterI1IsRightFix(ChartWindow w, ISeries s) : base(w, s)
        {
        }

        public override double GetDataX(double x)
        {
            Rectangle clientRectangle = ww.ClientRectangle;
            // Example: Right 500, x 400, XScale 10, i1 100 gives 100 - 100 / 10 = 90.
            double num = Math.Round(ww.i1 - (double)(clientRectangle.Right - x) / ww.XScale, 7);
            if ((double)ww.i1 < ww.im)
            {
                num += ww.im - (double)ww.i1;
            }
            return num;
        }
    }
}
