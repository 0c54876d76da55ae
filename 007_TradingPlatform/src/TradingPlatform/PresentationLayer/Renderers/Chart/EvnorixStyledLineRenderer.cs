/*
 * Draws a series of X/Y pairs as a polyline or a lightly smoothed curve, using a pen built from
 * ColorStyleWidth. Each item's first value becomes the screen X and its second the screen Y.
 * Points lying far outside the window are dropped before drawing. Draw and Dispose take the same
 * lock, so disposal waits for a running draw to finish.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml.Serialization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Scripts.Dynamic;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class EvnorixStyledLineRenderer : EvnorixDiagramLineRenderer
    {
        protected ColorStyleWidth colorStyleWidth;
        public Pen pen;

        public bool isCurve;

        protected object locker;

        public virtual ColorStyleWidth ColorStyleWidth
        {
            get
            {
                return colorStyleWidth;
            }

            set
            {
                // Disposes the old pen first; the constructor's assignment builds the initial pen
                // (pink, solid, width 1).
                colorStyleWidth = value;
                if (pen != null)
                    pen.Dispose();

                pen = new Pen(colorStyleWidth.Color, colorStyleWidth.Width);
                Utils.ProcessPen(this.pen, colorStyleWidth.Style);
            }
        }

        public EvnorixStyledLineRenderer(ChartBaseSeries serie)
        {
            this.Series = serie;
            this.ColorStyleWidth = new ColorStyleWidth(Color.Pink, LineStyle.Solid, 1);
            this.locker = new object();
        }

        public override bool FindMinMax(out double min, out double max, ChartWindow window)
        {
            min = max = 0.0;
            var legendSeries = LegendSeries;
            // With no legend series the range stays 0..0 and false is returned without asking
            // base.
            if (legendSeries == null || legendSeries.Count == 0)
                return false;
            return base.FindMinMax(out min, out max, window);
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!this.Visible) return;

            lock (locker)
            {
                if (LegendSeries == null)
                    return;

                PointF[] points = GetPoints(window);
                if (points == null || points.Length == 0)
                    return;

                // Clipping cuts the segments that run out to kept off-screen points; the clip and
                // the smoothing mode are restored in finally, even if drawing throws.
                gr.SetClip(window.ClientRectangle);
                SmoothingMode smoothingModeOld = gr.SmoothingMode;
                gr.SmoothingMode = SmoothingMode.HighQuality;

                try
                {
                    if (this.isCurve)
                        gr.DrawCurve(this.pen, points, 0.15f);
                    else
                        gr.DrawLines(this.pen, points);
                }
                catch
                {
                }
                finally
                {
                    gr.SmoothingMode = smoothingModeOld;
                    gr.ResetClip();
                }
            }
        }

        protected override PointF[] GetPoints(ChartWindow window)
        {
            if (Series == null)
                return new PointF[0];

            Rectangle r = window.ClientRectangle;
            var offset = 10000;
            // Points up to 10000 pixels beyond any edge are kept so lines still reach the edge.
            // For an 800 by 600 client rect at 0,0, X may run from -10000 to just under 10800, so
            // x = -500 is kept and x = -12000 is dropped.
            RectangleF outr = new Rectangle(r.X - offset, r.Y - offset, r.Width + 2 * offset, r.Height + 2 * offset);

            List<PointF> pnts = new List<PointF>();
            for (int i = 0; i < Series.Count; i++)
            {
                var pnt = GetPoint(i, window);
                if (outr.Contains(pnt))
                    pnts.Add(pnt);
            }

            return pnts.ToArray();
        }

        protected override PointF GetPoint(int index, ChartWindow window)
        {
            // Column 0 is the item's X value and column 1 its Y value, and both go through the
            // window's PointsConverter.
            var x = Series.GetValue(index, 0);
            var y = Series.GetValue(index, 1);
            var xx = window.PointsConverter.GetScreenX(x);
            var yy = window.PointsConverter.GetScreenY(y);
            return new PointF((float)xx, (float)yy);
        }

        public override void Dispose()
        {
            lock (locker)
            {
                base.Dispose();
            }
        }
    }
}
