/*
 * Draws a Fibonacci ellipse tool: one ellipse per level, centred on the first anchor, whose
 * half-axes are the horizontal and vertical screen offsets between the two anchors scaled by
 * Level/100. Draw and DrawSelection both go through Draw2MouseEvenet; the selection pass adds a
 * halo pen and skips fills and captions. Only ellipses lying wholly inside the chart's client area
 * are painted. IsSelectCheck hit-tests the ellipse outlines, and CheckingBillet moves floating
 * captions onto an ellipse where it crosses a window edge.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class FibonacciEllipseToolView : ToolView
    {
        /// <summary>
        /// The tool is cast to the ellipse type once in the constructor and used by the members
        /// below in place of dataCacheTool.
        /// </summary>
        private readonly FibonacciEllipseDataCacheTool _dataCacheTool;
        public override string Title
        {
            get
            {
                return "Fibonacci Ellipse";
            }
        }

        public FibonacciEllipseToolView(DataCacheTool dcTool)
            : base(dcTool)
        {
            _dataCacheTool = dataCacheTool as FibonacciEllipseDataCacheTool;
        }
        /// <summary>
        /// Tests the levels from last to first against each ellipse outline, widened by the tool's
        /// width. If the point lies outside the last level's ellipse entirely, the scan stops. A
        /// hit on any outline within TechicalPen returns true, and otherwise the base test decides.
        /// Example: anchors (100,100) and (160,140) at Level 50 give half-axes 30 and 20, so with
        /// width w the box is (70 - w/2, 80 - w/2, 60 + w, 40 + w).
        /// </summary>
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            for (int i = _dataCacheTool.levelsOptions.Length - 1; i >= 0; i--)
            {
                FibonacciLevelOptions fibo = _dataCacheTool.levelsOptions[i];
                GraphicsPath gPath = new GraphicsPath();
                int r = (int)((screenPoints[0][0] - screenPoints[1][0]) * fibo.Level / 100);
                if (r < 0)
                    r = r * (-1);
                int r1 = (int)((screenPoints[0][1] - screenPoints[1][1]) * fibo.Level / 100);
                if (r1 < 0)
                    r1 = r1 * (-1);

                Rectangle rect = new Rectangle(screenPoints[0][0] - r - _dataCacheTool.Width / 2,
                                 screenPoints[0][1] - r1 - _dataCacheTool.Width / 2,
                                       r * 2 + _dataCacheTool.Width, r1 * 2 + _dataCacheTool.Width);
                gPath.AddEllipse(rect);
                if (i == _dataCacheTool.levelsOptions.Length - 1 && !gPath.IsVisible(x, y))
                {
                    break;
                }
                else if (gPath.IsOutlineVisible(x, y, _dataCacheTool.TechicalPen))
                    return true;
                gPath.Dispose();
            }
            return base.IsSelectCheck(x, y, screenRect);
        }

        /// <summary>
        /// Draws the levels in order and keeps the previously painted ellipse. With ShowFilledArea,
        /// the band between that ellipse and the current one is filled with the previous level's
        /// brush. The fill and the captions are skipped in the selection pass. Captions also need
        /// both anchor offsets above 5 pixels and are drawn only in Degree format.
        /// </summary>
        void Draw2MouseEvenet(Graphics gr, ChartWindow ww, bool isSelected)
        {
            FibonacciLevelOptions[] levels = _dataCacheTool.levelsOptions;
            bool upsideDown = screenPoints[0][1] > screenPoints[1][1];
            string symbol = this._dataCacheTool.Symbol.Name;

            this.BilletsCount = levels.Length;
            Rectangle prevRect = new Rectangle();
            BaseFibonacciDataCacheTool.FibLineStyle prevFibLineStyle = null;
            for (int i = 0; i < levels.Length; i++)
            {
                FibonacciLevelOptions level = levels[i];
                BaseFibonacciDataCacheTool.FibLineStyle fibLineStyle = _dataCacheTool.GetFibLineStyle(isSelected, levels, i);
                // The box is centred on the first anchor. With the first anchor at (200,150), the
                // second at (100,100) and Level 100, the offsets are 100 and 50, giving (100, 100,
                // 200, 100). The int cast truncates each scaled offset.
                Rectangle rect = new Rectangle(screenPoints[0][0] - (int)((screenPoints[0][0] - screenPoints[1][0]) * level.Level / 100),
                                 screenPoints[0][1] - (int)((screenPoints[0][1] - screenPoints[1][1]) * level.Level / 100),
                                       (int)((screenPoints[0][0] - screenPoints[1][0]) * level.Level / 100) * 2,
                                       (int)((screenPoints[0][1] - screenPoints[1][1]) * level.Level / 100) * 2);
                // An ellipse is painted only when its box lies inside the client rectangle. A
                // skipped ellipse does not become prevRect, so the next fill is measured from the
                // last ellipse actually drawn.
                if (ww.ClientRectangle.Contains(rect))
                {
                    if (isSelected)
                        gr.DrawEllipse(dataCacheTool.PenHalo, rect);
                    gr.DrawEllipse(fibLineStyle.LinePen, rect);

                    if (_dataCacheTool.ShowFilledArea && prevFibLineStyle != null && !isSelected)
                    {
                        using (GraphicsPath gPath = new GraphicsPath())
                        {
                            using (GraphicsPath gPathPrev = new GraphicsPath())
                            {
                                gPath.AddEllipse(rect);
                                gPathPrev.AddEllipse(prevRect);
                                using (Region regionClip = new Region(gPath))
                                {
                                    using (Region region2Clip = new Region(gPathPrev))
                                    {
                                        // Excluding the previous ellipse's region leaves only the
                                        // part of the current ellipse that lies outside it.
                                        regionClip.Exclude(region2Clip);
                                        gr.FillRegion(prevFibLineStyle.FillAreaBrush, regionClip);
                                    }
                                }
                            }
                        }
                    }
                    prevRect = rect;
                    prevFibLineStyle = fibLineStyle;

                    if (!isSelected && Math.Abs(screenPoints[0][0] - screenPoints[1][0]) > 5 && Math.Abs(screenPoints[0][1] - screenPoints[1][1]) > 5)
                    {
                        var text = FormatFibonacciText(level.Level, this._dataCacheTool.Points, symbol);
                        SizeF textSizeF = gr.MeasureString(text, fibLineStyle.CaptionFont);
                        Point point, point2;
                        // Both branches put point 5 pixels above the bottom end of the vertical
                        // axis and point2 the text height plus 5 below the top end, whichever
                        // anchor is higher. Both are centred horizontally for the text width plus
                        // 9.
                        if (upsideDown)
                        {
                            point = new Point(screenPoints[0][0] - ((int)textSizeF.Width + 9) / 2, screenPoints[0][1] + (int)((screenPoints[0][1] - screenPoints[1][1]) * level.Level / 100) - 5);
                            point2 = new Point(screenPoints[0][0] - ((int)textSizeF.Width + 9) / 2, screenPoints[0][1] - (int)((screenPoints[0][1] - screenPoints[1][1]) * level.Level / 100) + (int)textSizeF.Height + 5);
                        }
                        else
                        {
                            point = new Point(screenPoints[0][0] - ((int)textSizeF.Width + 9) / 2, screenPoints[0][1] - (int)((screenPoints[0][1] - screenPoints[1][1]) * level.Level / 100) - 5);
                            point2 = new Point(screenPoints[0][0] - ((int)textSizeF.Width + 9) / 2, screenPoints[0][1] + (int)((screenPoints[0][1] - screenPoints[1][1]) * level.Level / 100) + (int)textSizeF.Height + 5);
                        }
                        // pfloatingTop lies 3 pixels right of the ellipse, and pfloatingBot lies
                        // left of it by the text width plus 12; both sit near the centre's height.
                        Point pfloatingTop = new Point(screenPoints[0][0] + rect.Width / 2 + 3, screenPoints[0][1] + (int)textSizeF.Height + 2);
                        Point pfloatingBot = new Point(screenPoints[0][0] - rect.Width / 2 - ((int)textSizeF.Width + 9) - 3, screenPoints[0][1] + ((int)textSizeF.Height + 5) / 2);
                        Point p1 = Point.Empty;
                        // Top locations start from point2 near the top of the ellipse, and bottom
                        // locations start from point near its bottom. Only the floating variants
                        // are passed to CheckingBillet.
                        switch (_dataCacheTool.billetLocation)
                        {
                            case ArcBilletlocation.fixedTop:
                            case ArcBilletlocation.floatingTop:
                                {
                                    p1 = point2;
                                    if (_dataCacheTool.billetLocation == ArcBilletlocation.floatingTop)
                                        p1 = CheckingBillet(ww, point, point2, pfloatingTop, pfloatingBot, upsideDown, p1, rect, billetRects[i], _dataCacheTool.billetLocation);
                                    break;
                                }
                            case ArcBilletlocation.fixedBot:
                            case ArcBilletlocation.floationgBot:
                                {
                                    p1 = point;
                                    if (_dataCacheTool.billetLocation == ArcBilletlocation.floationgBot)
                                        p1 = CheckingBillet(ww, point2, point, pfloatingTop, pfloatingBot, upsideDown, p1, rect, billetRects[i], _dataCacheTool.billetLocation);
                                    break;
                                }
                        }

                        // The returned rectangle is stored in billetRects[i], and CheckingBillet
                        // uses its size on the following draw.
                        if (_dataCacheTool.dataFormat == FibonacciEllipseDataCacheTool.DataFormat.Degree)
                            billetRects[i] = DrawFibonacciText(gr, ww, p1.X, p1.Y, text, fibLineStyle.CaptionFont, fibLineStyle.CaptionFontColor);
                    }
                }
            }
        }

        /// <summary>
        /// Moves a floating caption onto the ellipse where it crosses a window boundary. It tests
        /// the left edge, the bottom edge, the top edge and a vertical line inset from the right by
        /// the caption width, in that order, so a later match overrides an earlier one. Left and
        /// right crossings apply only when p1 already overflows that edge. Bottom crossings apply
        /// only to floating-bottom captions, lifted 3 pixels, and top crossings only to
        /// floating-top captions, lowered by the caption height.
        /// </summary>
        private Point CheckingBillet(ChartWindow ww, Point ptxtTOP, Point ptxtbot, Point pfloatingTop, Point pfloatingBot, bool upsideDown, Point p1, Rectangle rect, Rectangle billetRect, ArcBilletlocation ab)
        {
            PointF pointRect = new PointF(ww.ClientRectangle.Width-billetRect.Width, 0),
                   pointRect2 = new PointF(ww.ClientRectangle.Width - billetRect.Width, ww.ClientRectangle.Height),
                   pointRect3 = new PointF(0, ww.ClientRectangle.Height),
                   pointRect4 = new PointF(ww.ClientRectangle.Width, ww.ClientRectangle.Height),
                   pointRect5 = new PointF(0, 0),
                   pointRect6 = new PointF((ww.ClientRectangle.Width), 0);
            PointF pointLeft = new PointF(ww.ClientRectangle.Left, 0),
                pointLeft2 = new PointF(ww.ClientRectangle.Left, ww.ClientRectangle.Height);
            var isCHngBToText = false;
            // The ellipse box is moved into window-relative y to match the edge lines built above;
            // ClientRectangle.Y is added back at the end only when p1 came from a crossing.
            rect.Y -= ww.ClientRectangle.Y;
            PointF[] pp;
            pp = ChartMath.FindEllipseSegmentIntersections(rect, pointLeft, pointLeft2, true);
            if (pp.Length != 0)
            {
                if (ww.ClientRectangle.Left >= p1.X)
                {
                    if (ab == ArcBilletlocation.floationgBot)
                        p1 = Point.Round(pp[0]);
                    else
                    if (ab == ArcBilletlocation.floatingTop)
                    {
                        if (pp.Length > 1)
                            p1 = Point.Round(pp[1]);
                        else
                            p1 = Point.Round(pp[0]);
                        p1.Y += billetRect.Height;
                    }
                    isCHngBToText = true;
                }
            }
            pp = ChartMath.FindEllipseSegmentIntersections(rect, pointRect3, pointRect4, true);
            if (pp.Length != 0)
            {
                if (ab == ArcBilletlocation.floationgBot)
                {
                    if (pp.Length > 1)
                    {
                        // With two crossings, a caption right of the window's horizontal middle
                        // takes the second one returned, otherwise the first.
                        if (p1.X > (ww.ClientRectangle.Width) / 2)
                            p1 = Point.Round(pp[1]);
                        else
                            p1 = Point.Round(pp[0]);
                    }
                    else
                        p1 = Point.Round(pp[0]);
                    p1.Y -= 3;
                    isCHngBToText = true;
                }
            }
            pp = ChartMath.FindEllipseSegmentIntersections(rect, pointRect5, pointRect6, true);
            if (pp.Length != 0)
            {
                if (ab == ArcBilletlocation.floatingTop)
                {
                    if (pp.Length > 1)
                    {
                        if (p1.X > (ww.ClientRectangle.Width) / 2)
                            p1 = Point.Round(pp[1]);
                        else
                            p1 = Point.Round(pp[0]);
                    }
                    else
                        p1 = Point.Round(pp[0]);
                    p1.Y += billetRect.Height;
                    isCHngBToText = true;
                }
            }
            pp = ChartMath.FindEllipseSegmentIntersections(rect, pointRect, pointRect2, true);
            if (pp.Length != 0)
            {
                if (p1.X + billetRect.Width >= ww.ClientRectangle.Right)
                {
                    if (ab == ArcBilletlocation.floationgBot)
                        p1 = Point.Round(pp[0]);
                    else
                    if (ab == ArcBilletlocation.floatingTop)
                    {
                        if (pp.Length > 1)
                            p1 = Point.Round(pp[1]);
                        else
                            p1 = Point.Round(pp[0]);
                        p1.Y += billetRect.Height;
                    }
                    isCHngBToText = true;
                }
            }
            else
            if (pp.Length == 0)
            {
                // The ellipse does not reach the inset right line, but the caption still overflows
                // the right edge, so it falls back to pfloatingTop just right of the ellipse. That
                // point is already in screen coordinates, so no offset is added.
                if (p1.X + billetRect.Width >= ww.ClientRectangle.Right)
                {
                    p1 = pfloatingTop;
                }
            }
            if (isCHngBToText)
                p1.Y += ww.ClientRectangle.Y;
            return p1;
        }

        /// <summary>
        /// The ellipses are painted first, so base.Draw paints over them.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            Draw2MouseEvenet(gr, ww, false);
            base.Draw(gr, ww, param);
        }

        /// <summary>
        /// The halo pass runs only when AllowSelection permits it; the anchor handles are always
        /// drawn.
        /// </summary>
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (AllowSelection())
                Draw2MouseEvenet(gr, ww, true);
            DrawAllPoints(gr, ww);
        }

        /// <summary>
        /// Draws the anchor segment with the tool's configured ray type, unless a Fibonacci tool
        /// has its trend line hidden.
        /// </summary>
        protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
        {
            BaseFibonacciDataCacheTool dct = dataCacheTool as BaseFibonacciDataCacheTool;
            if (dct != null && !dct.TrendLineShowed)
                return;
            DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], dataCacheTool.RayType);
        }
    }
}
