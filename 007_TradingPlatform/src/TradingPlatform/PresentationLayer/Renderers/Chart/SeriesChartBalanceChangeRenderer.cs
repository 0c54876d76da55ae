/*
 * Fills the area between a series line and a horizontal baseline at BaseValue. Pieces above the
 * baseline use the theme's buy colors and pieces below use its sell colors. Draw shifts the points
 * by half a bar, cuts the line where it crosses the baseline, and closes each piece into a polygon
 * on the baseline. DrawItem fills each polygon with a gradient that fades toward the baseline and
 * strokes its outline. The constructor calls ThemeChanged so the six colors are set before any
 * draw.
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
    /// <summary>
    /// Filled line renderer, which changes color when the value crosses the base value.
    /// </summary>
    public class SeriesChartBalanceChangeRenderer : DiagramSolidRenderer
    {
        protected Color GradienColorDown0;
        protected Color GradienColorDown1;
        protected Color GradienColorUp0;
        protected Color GradienColorUp1;
        protected Color LineColorUp;
        protected Color LineColorDown;

        public double BaseValue = 0;

        public SeriesChartBalanceChangeRenderer()
            : base()
        {
            this.Docking = DockStyle.Fill;
            // Without this call the gradient and line colors would stay empty.
            this.ThemeChanged(true);
            this.LineNumber = 1;
        }

        public SeriesChartBalanceChangeRenderer(int line)
            : this()
        {
            LineNumber = line;
        }

        public override bool FindMinMax(out double min, out double max, ChartWindow window)
        {
            if (!base.FindMinMax(out min, out max, window))
                return false;
            return true;
        }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (!this.Visible) return;
            var legendSeries = LegendSeries;
            if (legendSeries == null || legendSeries.Count == 0 || window.XScale == 0 || window.YScale == 0)
                return;

            var windowRect = window.ClientRectangle;
            gr.SetClip(windowRect);
            Pen pen = new Pen(legendSeries.GetColor(this.lineNumber));
            var points = this.GetPoints(window);
            if (points.Length == 0)
                return;
            // Shifts each point right by half a bar, using Math.Round's round-to-even rule: an
            // XScale of 7 gives 4 and an XScale of 5 gives 2.
            float shift = (float) Math.Round(window.XScale / 2);
            for (int i = 0; i < points.Length; i++)
                points[i].X += shift;

            // baseline at BaseValue, clamped to the window
            double baselineY = window.PointsConverter.GetScreenY(this.BaseValue);
            if (baselineY > windowRect.Bottom)
                baselineY = windowRect.Bottom;
            if (baselineY < windowRect.Top)
                baselineY = windowRect.Top;
            int baseline = (int)baselineY;

            // A single point gets a zero-length line in the legend color and no fill.
            if (points.Length == 1)
            {
                gr.DrawLine(pen, points[0], points[0]);
                gr.ResetClip();
                return;
            }

            //divide line in points to separate colored lines
            List<List<PointF>> lines = new List<List<PointF>>();
            int i1 = 0;

            var line1 = new List<PointF>();

            // The first piece starts on the baseline below the first point, which closes its
            // polygon on the left.
            line1.Add(new PointF(points[0].X, baseline));
            while (i1 < points.Length - 1)
            {
                line1.Add(points[i1]);
                // Only a strict change of side splits the line; a point exactly on the baseline
                // does not. A larger screen Y means a value below BaseValue.
                if ((points[i1].Y < baseline && points[i1 + 1].Y > baseline)
                    || (points[i1].Y > baseline && points[i1 + 1].Y < baseline))
                {
                    //split line
                    PointF point = new PointF(((baseline - points[i1].Y) * (points[i1 + 1].X - points[i1].X)) / (points[i1 + 1].Y - points[i1].Y) + points[i1].X, baseline);
                    line1.Add(point);
                    lines.Add(line1);
                    line1 = new List<PointF>();
                    line1.Add(point);
                }
                i1 += 1;
            }

            lines.Add(line1);
            // The last piece gets the final point and a baseline corner under it, which closes its
            // polygon on the right.
            lines[lines.Count - 1].Add(points[points.Length - 1]);
            lines[lines.Count - 1].Add(new PointF(points[points.Length - 1].X, baseline));

            for (int i2 = 0; i2 < lines.Count; i2++)
            {
                DrawItem(gr, window, lines[i2], pen, baseline, i2 == lines.Count - 1);
            }
            gr.ResetClip();
        }

        private void DrawItem(Graphics gr, ChartWindow window, List<PointF> points, Pen pen, int baseline, bool last)
        {
            // By Y, xMax ends as the point lowest on screen and xMin as the highest.
            var xMax = points[0];
            var xMin = points[0];
            for (var i = 1; i < points.Count; i++)
            {
                if (xMax.Y < points[i].Y)
                {
                    xMax = points[i];
                }
                if (xMin.Y > points[i].Y)
                {
                    xMin = points[i];
                }
            }

            // The pen stays white when no point leaves the baseline, so a flat piece is stroked
            // without a fill.
            Pen p = System.Drawing.Pens.White;

            // Checked first, so a piece with points on both sides takes the sell colors. The
            // gradient runs from the lowest point to one pixel above the baseline.
            if (xMax.Y > baseline)
            {
                solidPriceColorBrush = new LinearGradientBrush(xMax, new PointF(xMax.X, baseline - 1), GradienColorDown0, GradienColorDown1);
                gr.FillPolygon(this.solidPriceColorBrush, points.ToArray());
                p = new Pen(LineColorDown);

            }
            else if (xMin.Y < baseline)
            {
                solidPriceColorBrush = new LinearGradientBrush(xMin, new PointF(xMin.X, baseline), GradienColorUp0, GradienColorUp1);
                gr.FillPolygon(this.solidPriceColorBrush, points.ToArray());
                p = new Pen(LineColorUp);
            }

            if (points.Count == 1)
            {
                gr.DrawLine(p, points[0], points[0]);
                return;
            }
            
            SmoothingMode smoothingModeOld = gr.SmoothingMode;
            gr.SmoothingMode = SmoothingMode.HighQuality;
            
            PointF[] realpoints;
            // On the last piece the closing baseline corner is left out of the outline; a piece of
            // only two points keeps both.
            if (last && points.Count > 2)
            {
                realpoints = points.GetRange(0, points.Count - 1).ToArray();
            }
            else
            {
                realpoints = points.ToArray();
            }
            gr.DrawLines(p, realpoints);

            gr.SmoothingMode = smoothingModeOld;
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            // Each gradient runs from the theme color to the same color at alpha 0, so fills fade
            // out toward the baseline.
            this.GradienColorDown0 = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor;
            this.GradienColorDown1 = Color.FromArgb(0, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor);
            this.LineColorDown = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor;
            this.GradienColorUp0 = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor;
            this.GradienColorUp1 = Color.FromArgb(0, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor);
            this.LineColorUp = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor;
        }
    }
}
