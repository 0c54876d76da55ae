/*
 * Draws a Fibonacci arc tool: one circle or half circle per level, centred on the second anchor
 * point, with a radius equal to the screen distance between the two anchors times Level/100.
 * UpdateAdditionalPoints samples each level's circle in screen space, converts the samples to data
 * coordinates and stores them after the two anchors in the tool's point array. Draw2MouseEvenet
 * draws each level as a curve through lastCurvePoints, taken in groups of 40 points per level.
 * While an anchor is being dragged and the distance has changed since sampling, DrawLevelArcs also
 * paints a live preview with DrawArc. CheckingBillet moves level captions onto the visible part of
 * an arc near the window edges.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class FibonacciArcToolView : BaseCurveToolView
    {

        public override string Title => "Fibonacci Arc";
        private Point[] lastDraggedPoints = new Point[3] { new Point(), new Point(), new Point() };
        /// <summary>
        /// Anchor distance in pixels at the time calcDoublePoints last sampled the arcs;
        /// Draw2MouseEvenet compares the current distance with it to tell whether the stored curves
        /// are stale during a drag.
        /// </summary>
        private double lastDistance = 0;

        public FibonacciArcToolView(DataCacheTool dcTool)
            : base(dcTool)
        {

        }
        #region Drawing Part
        /// <summary>
        /// Live preview used while dragging: draws each level directly with DrawArc around the
        /// second anchor, with radius distance × Level/100 and each bounding-box value truncated to
        /// whole pixels. Levels below 1 are skipped, and nothing is drawn when both anchors
        /// coincide. For example, distance 200 and Level 61.8 give radius 123.6, so the box starts
        /// 123 pixels left of and above the centre and is 247 pixels wide.
        /// </summary>
        void DrawLevelArcs(Graphics gr, ChartWindow ww, bool isSelected)
        {
            FibonacciArcDataCacheTool dct = dataCacheTool as FibonacciArcDataCacheTool;
            FibonacciLevelOptions[] levels = dct.levelsOptions;
            double[][] points = dct.Points;
            Pen p = isSelected ? dataCacheTool.PenHighlight : dataCacheTool.Pen;
            Font font = dct.Font;
            Color fontColor = dct.FontColor;
            bool showFullArc = dct.showFullArc;
            var yDiff = screenPoints[1][1] - screenPoints[0][1];
            var xDiff = screenPoints[1][0] - screenPoints[0][0];
            for (int i = 0; i < levels.Length; i++)
            {
                if (levels[i].Level < 1)
                {
                    continue;
                }
                double distance = Math.Sqrt(yDiff * yDiff + xDiff * xDiff);
                if (distance > 0)
                {
                    // GDI+ measures angles clockwise from the positive x axis, so start 180 with a
                    // 180 sweep paints the upper half and start 0 paints the lower half. Either
                    // way the half drawn faces the first anchor, and a full arc sweeps 360.
                    float startAngle = 180;
                    float arcAngle = 180;
                    if (showFullArc)
                        arcAngle = 360;
                    if (screenPoints[0][1] > screenPoints[1][1])
                        startAngle = 0;
                    gr.DrawArc(p, (float)(int)(screenPoints[1][0] - distance * levels[i].Level / 100), (float)(int)(screenPoints[1][1] - distance * levels[i].Level / 100), (float)(int)(2 * distance * levels[i].Level / 100), (float)(int)(2 * distance * levels[i].Level / 100), startAngle, arcAngle);
                }
            }
        }

        /// <summary>
        /// The halo pass runs only when AllowSelection permits it, but the anchor handles from
        /// DrawAllPoints are always painted.
        /// </summary>
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (AllowSelection())
                Draw2MouseEvenet(gr, ww, true);

            DrawAllPoints(gr, ww);
        }

        /// <summary>
        /// The arcs are painted before base.Draw, so whatever the base draws lands on top of them.
        /// </summary>
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            Draw2MouseEvenet(gr, ww, false);
            base.Draw(gr, ww, param);
        }

        /// <summary>
        /// Draws every level of at least 1 as a curve through its slice of lastCurvePoints: a
        /// closed 40-point curve for a full arc or an open curve through the first 21 points for a
        /// half arc, with the halo pen underneath when isSelected is true. When the anchors are
        /// more than 10 pixels apart it also places and draws each level's caption. Any exception
        /// is logged and swallowed, so a failure ends this tool's drawing for the frame without
        /// reaching the caller.
        /// </summary>
        void Draw2MouseEvenet(Graphics gr, ChartWindow ww, bool isSelected)
        {
            try
            {
                if (lastCurvePoints == null || this.screenPoints == null || this.screenPoints.Length == 0)
                    return;
                double distance = ChartMath.CalcDistanceFromPointToPoint(new Point(screenPoints[1][0], screenPoints[1][1]), new Point(screenPoints[0][0], screenPoints[0][1]));
                // During an anchor drag, once the distance differs by 0.2 pixel or more from
                // lastDistance the sampled curves no longer match the anchors, so the DrawArc
                // preview is painted as well.
                if (movement.ActivePointIndex >= 0 && movement.IsMoving && Math.Abs(distance - lastDistance) >= 0.2)
                    DrawLevelArcs(gr, ww, true);

                FibonacciArcDataCacheTool dct = dataCacheTool as FibonacciArcDataCacheTool;
                FibonacciLevelOptions[] levels = dct.levelsOptions;
                double[][] points = dct.Points;
                Pen p = selection.CurrentState == SelectionState.Selected ? dataCacheTool.PenHighlight : dataCacheTool.Pen;
                Font font = dct.Font;
                Color fontColor = dct.FontColor;
                bool showFullArc = dct.showFullArc;

                // Set to the full level count, skipped levels included, because the captions below
                // are addressed by the level index i.
                BilletsCount = levels.Length;

                var yDiff = screenPoints[1][1] - screenPoints[0][1];
                var xDiff = screenPoints[1][0] - screenPoints[0][0];
                // Curves are drawn only when the first curve point lies within ±999999999 on both
                // axes; otherwise the whole level loop is skipped.
                if (lastCurvePoints[0].X < 999999999 && lastCurvePoints[0].Y < 999999999 && lastCurvePoints[0].X > -999999999 && lastCurvePoints[0].Y > -999999999)
                    for (int i = 0; i < levels.Length; i++)
                    {
                        if (levels[i].Level < 1)
                            continue;
                        // Level i owns the 40 points starting at i * 40. A half arc uses the first
                        // 21 of them, which are the samples from angle 0 to about π in
                        // calcDoublePoints' order. For i = 2, a full arc takes points 80..119 and
                        // a half arc takes points 80..100.
                        var points2 = lastCurvePoints.GetRange(i * 40, showFullArc ? 40 : 21).ToArray();
                        BaseFibonacciDataCacheTool.FibLineStyle fibLineStyle = dct.GetFibLineStyle(selection.CurrentState != SelectionState.None, levels, i);
                        if (showFullArc == true)
                        {
                            if (isSelected)
                                gr.DrawClosedCurve(dataCacheTool.PenHalo, points2);
                            gr.DrawClosedCurve(fibLineStyle.LinePen, points2);
                        }
                        else
                        {
                            if (isSelected)
                                gr.DrawCurve(dataCacheTool.PenHalo, points2);
                            gr.DrawCurve(fibLineStyle.LinePen, points2);
                        }
                        // Captions are drawn only when the anchors are more than 10 pixels apart.
                        if (distance > 10)
                        {
                            using (SolidBrush fontBrush = new SolidBrush(fibLineStyle.CaptionFontColor))
                            {
                                var text = FormatFibonacciText(levels[i].Level, points, dataCacheTool.Symbol.Name);
                                SizeF textSizeF = gr.MeasureString(text, dct.Font);
                                Rectangle s;
                                using (GraphicsPath g = new GraphicsPath())
                                {
                                    // The caption bounds come from the full 40-point curve even
                                    // when only a half arc is drawn, so s spans the whole circle.
                                    g.AddCurve(lastCurvePoints.GetRange(i * 40, 40).ToArray());
                                    s = Rectangle.Round(g.GetBounds());
                                }
                                // These are the candidate caption spots. point sits just inside
                                // the bottom of the circle's bounds and point2 at its top.
                                // pfixedBot is at the left end of the horizontal diameter, and
                                // pfloatingTop is at its right end, pulled in by the text width
                                // plus 8. All are shifted left or up by the caption font height.
                                Point point = new Point(screenPoints[1][0] - fibLineStyle.CaptionFont.Height, s.Bottom - (int)textSizeF.Height - 4);
                                Point point2 = new Point(screenPoints[1][0] - fibLineStyle.CaptionFont.Height, s.Top);
                                Point pfixedBot = new Point(screenPoints[1][0] - (int)(distance * levels[i].Level / 100), screenPoints[1][1] - fibLineStyle.CaptionFont.Height);
                                Point pfloatingTop = new Point(screenPoints[1][0] + (int)(distance * levels[i].Level / 100) - (int)textSizeF.Width - 8, screenPoints[1][1] - fibLineStyle.CaptionFont.Height);
                                // True when the first anchor is above the second on screen, which
                                // is when a half arc is the upper half.
                                var upsideDown = screenPoints[0][1] < screenPoints[1][1];
                                Point p1 = new Point();
                                // A half arc opening upward uses its top spot even for bottom
                                // locations. Top locations use the top spot whenever the arc opens
                                // upward or is full. Fixed locations keep the chosen spot, and
                                // floating ones are passed to CheckingBillet only for a full arc.
                                switch (dct.billetLocation)
                                {
                                    case ArcBilletlocation.fixedBot:
                                    case ArcBilletlocation.floationgBot:
                                        if (upsideDown && !dct.showFullArc) p1 = point2;
                                        else p1 = point;
                                        if (dct.billetLocation == ArcBilletlocation.floationgBot && dct.showFullArc)
                                            p1 = CheckingBillet(ww, point2, point, pfixedBot, pfloatingTop, p1, this.billetRects[i], upsideDown, s, dct.billetLocation, showFullArc);
                                        break;
                                    case (ArcBilletlocation.fixedTop):

                                    case (ArcBilletlocation.floatingTop):
                                        {
                                            if (upsideDown || dct.showFullArc)
                                                p1 = point2;
                                            else p1 = point;
                                            if (dct.billetLocation == ArcBilletlocation.floatingTop && dct.showFullArc)
                                                p1 = CheckingBillet(ww, point2, point, pfixedBot, pfloatingTop, p1, this.billetRects[i], upsideDown, s, dct.billetLocation, showFullArc);
                                            break;
                                        }
                                }
                                // Captions are drawn only in Percent format. The returned
                                // rectangle is kept in billetRects[i], and CheckingBillet uses its
                                // size from the previous draw.
                                if (dct.dataFormat == DataFormat.Percent)
                                    billetRects[i] = DrawBilletWithText(gr, text, fibLineStyle.CaptionFont, p1, fibLineStyle.CaptionFontColor);
                            }
                        }
                    }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Moves the caption anchor p1 onto the arc where the circle's bounds cross a window
        /// boundary. It tests a vertical line inset from the right edge by the caption width, then
        /// the bottom, top and left edges, and each later match overrides an earlier one. For the
        /// bottom and top edges with two crossings, the choice depends on whether p1 lies right of
        /// the window's horizontal middle. ClientRectangle.Y is added back only when p1 was taken
        /// from a crossing.
        /// </summary>
        private Point CheckingBillet(ChartWindow ww, Point point2, Point point, Point pfixedBot, Point pfloatingTop, Point p1, Rectangle billetRect, bool upsideDown, Rectangle sRect, ArcBilletlocation ab, bool showFullArc)
        {
            // Shifts the bounds by the window's client offset so they match the window-relative
            // edge lines built below.
            sRect.Y -= ww.ClientRectangle.Y;
            // A full arc is treated as upside-down, so it follows the same branches as an
            // upward-opening half arc.
            if ((dataCacheTool as FibonacciArcDataCacheTool).showFullArc)
                upsideDown = true;
            if (!upsideDown)
                p1 = point;

            // pointRect/pointRect2 form the vertical line inset from the right by the caption
            // width, pointRect3/4 the bottom edge, pointRect5/6 the top edge, and
            // pointLeft/pointLeft2 the left edge.
            PointF pointRect = new PointF(ww.ClientRectangle.Width - billetRect.Width, 0),
                   pointRect2 = new PointF(ww.ClientRectangle.Width - billetRect.Width, ww.ClientRectangle.Height),
                   pointRect3 = new PointF(0, (ww.ClientRectangle.Height)),
                   pointRect4 = new PointF((ww.ClientRectangle.Width), (ww.ClientRectangle.Height)),
                   pointRect5 = new PointF(0, 0),
                   pointRect6 = new PointF((ww.ClientRectangle.Width), 0);
            PointF pointLeft = new PointF(ww.ClientRectangle.Left, 0),
                pointLeft2 = new PointF(ww.ClientRectangle.Left, ww.ClientRectangle.Height);
            var chk = false;
            var k = ChartMath.FindEllipseSegmentIntersections(sRect, pointRect, pointRect2, true);
            if (k.Length != 0)
            {
                if ((ab == ArcBilletlocation.floatingTop ||
                    (ab == ArcBilletlocation.floationgBot && !showFullArc)) && upsideDown)
                {
                    if (p1.X + billetRect.Width >= ww.ClientRectangle.Right)
                    {
                        if (k.Length > 1)
                            p1 = Point.Round(k[1]);
                        else
                            p1 = Point.Round(k[0]);
                        chk = true;
                    }
                }
                else
                if (ab == ArcBilletlocation.floationgBot ||
                    !upsideDown)
                {
                    if (p1.X + billetRect.Width >= ww.ClientRectangle.Right)
                    {
                        p1 = Point.Round(k[0]);
                        p1.Y -= billetRect.Height;
                        chk = true;
                    }
                }
            }
            else
            if (k.Length == 0)
            {
                // The arc does not reach the inset right line, yet the caption still overflows the
                // right edge: a floating-top caption then falls back to the left end of the
                // horizontal diameter.
                if (p1.X + billetRect.Width >= ww.ClientRectangle.Right && ab == ArcBilletlocation.floatingTop)
                {
                    p1 = pfixedBot;
                }
            }
            k = ChartMath.FindEllipseSegmentIntersections(sRect, pointRect3, pointRect4, true);
            if (k.Length != 0)
            {
                if (ab == ArcBilletlocation.floatingTop && upsideDown)
                {
                    // Only a caption whose top would still be at or below the window bottom is
                    // moved onto the crossing and lifted by its height.
                    if (p1.Y - billetRect.Height >= ww.ClientRectangle.Bottom)
                    {
                        if (k.Length > 1)
                            p1 = Point.Round(k[1]);
                        else
                            p1 = Point.Round(k[0]);
                        p1.Y -= billetRect.Height;
                        chk = true;
                    }
                }
                else
                if (ab == ArcBilletlocation.floationgBot || ab == ArcBilletlocation.floatingTop)
                {
                    // Otherwise, for downward half arcs and full arcs, any crossing of the bottom
                    // edge moves the caption there, lifted by its height.
                    if (!upsideDown || showFullArc)
                    {
                        if (k.Length > 1)
                        {
                            if (p1.X > (ww.ClientRectangle.Width) / 2)
                                p1 = Point.Round(k[1]);
                            else
                                p1 = Point.Round(k[0]);
                        }
                        else
                            p1 = Point.Round(k[0]);
                        p1.Y -= billetRect.Height;
                        chk = true;
                    }
                }
            }
            k = ChartMath.FindEllipseSegmentIntersections(sRect, pointRect5, pointRect6, true);
            if (k.Length != 0)
            {
                // A crossing of the top edge moves the caption there, unshifted, for floating-top
                // captions on upward or full arcs and for floating-bottom captions on upward half
                // arcs.
                if ((ab == ArcBilletlocation.floatingTop && (upsideDown || showFullArc)) ||
                    (ab == ArcBilletlocation.floationgBot && upsideDown && !showFullArc))
                {
                    if (k.Length > 1)
                    {
                        if (p1.X > (ww.ClientRectangle.Width) / 2)
                            p1 = Point.Round(k[1]);
                        else
                            p1 = Point.Round(k[0]);
                    }
                    else
                        p1 = Point.Round(k[0]);
                    chk = true;
                }
            }
            k = ChartMath.FindEllipseSegmentIntersections(sRect, pointLeft, pointLeft2, true);
            if (k.Length != 0)
            {
                // The left edge counts only when p1 is already at or past it. The upward cases
                // take the crossing as is, and the others lift it by the caption height.
                if (p1.X <= ww.ClientRectangle.Left)
                {
                    if ((ab == ArcBilletlocation.floatingTop ||
                    (ab == ArcBilletlocation.floationgBot && !showFullArc)) && upsideDown)
                    {
                        if (k.Length > 1)
                            p1 = Point.Round(k[1]);
                        else
                            p1 = Point.Round(k[0]);
                        chk = true;
                    }
                    else
                    if (ab == ArcBilletlocation.floationgBot ||
                        !upsideDown)
                    {
                        p1 = Point.Round(k[0]);
                        p1.Y -= billetRect.Height;
                        chk = true;
                    }
                }
            }
            if (chk == true) p1.Y += ww.ClientRectangle.Y;
            return p1;
        }
        #endregion

        #region Calculation Points for FullArc
        /// <summary>
        /// The base refreshes the screen points first. The arc samples are recomputed only when
        /// ForceUpdateAdditionalPoints is set, and the flag is cleared before recomputing so that
        /// one request triggers one pass.
        /// </summary>
        public override void UpdateScreenPoints(ChartWindow ww, ChartCashItemSeries cashItemSeries = null)
        {
            base.UpdateScreenPoints(ww, cashItemSeries);
            if (dataCacheTool.ForceUpdateAdditionalPoints)
            {
                dataCacheTool.ForceUpdateAdditionalPoints = false;
                UpdateAdditionalPoints(ww, -1, cashItemSeries);
            }
        }
        /// <summary>
        /// Rebuilds the sampled arc points. UpdateScreenPointsALL runs before sampling, because
        /// calcDoublePoints reads screenPoints, and again after the new points are assigned.
        /// Samples go into a copy of the tool's points from index 2 on, leaving the two anchors
        /// untouched. The array keeps its length: surplus samples are dropped, and slots without a
        /// sample get a copy of the value at index 2.
        /// </summary>
        internal override void UpdateAdditionalPoints(ChartWindow ww, int pointIndex = -1, ChartCashItemSeries cashItemSeries = null)
        {
            UpdateScreenPointsALL(ww, cashItemSeries, true);
            var list = calcDoublePoints(ww, cashItemSeries);
            var points = dataCacheTool.CopyPoints();
            for (int i = 0; i < points.Length - 2; i++)
            {
                if (i < list.Count)
                {
                    points[2 + i] = list[i];
                }
                else
                {
                    points[2 + i] = new double[] { points[2][0], points[2][1] };
                }
            }
            dataCacheTool.Points = points;
            UpdateScreenPointsALL(ww, cashItemSeries, false);
        }

        /// <summary>
        /// Samples each level's circle around the second anchor in screen pixels, with radius equal
        /// to the anchor distance times Level/100. The angle steps by 0.157 rad while it stays
        /// below 6.28, giving roughly 40 samples per level. Each sample is converted to data
        /// coordinates; for Relative or Log series the price is passed through that converter's
        /// Revert before it is stored. Levels of 0 produce no samples.
        /// </summary>
        List<double[]> calcDoublePoints(ChartWindow ww, ChartCashItemSeries cashItemSeries)
        {
            var listPoints = new List<double[]>();
            var x = this.screenPoints[1][0];
            var y = this.screenPoints[1][1];
            double Rotation = 0;

            lastDistance = ChartMath.CalcDistanceFromPointToPoint(new Point(screenPoints[1][0], screenPoints[1][1]), new Point(screenPoints[0][0], screenPoints[0][1]));
            double Increment = 0.157;
            var tmpFibonacciArcDTM = dataCacheTool as FibonacciArcDataCacheTool;
            for (int i = 0; i < tmpFibonacciArcDTM.levelsOptions.Length; i++)
            {
                var x0 = lastDistance * tmpFibonacciArcDTM.levelsOptions[i].Level / 100;
                // The y radius is negated when the second anchor is lower on screen, so the first
                // half of the samples lies on the first anchor's side. Example: anchors (100,50)
                // and (100,150) with Level 50 give x0 = 50 and y0 = -50, so the sample near angle
                // 1.57 is about (100,100).
                var y0 = lastDistance * (screenPoints[1][1] > screenPoints[0][1] ? -1 : 1) * tmpFibonacciArcDTM.levelsOptions[i].Level / 100;
                if (x0 != 0 && y0 != 0)
                {
                    for (var Angle = 0.0; Angle < 6.28; Angle += Increment)
                    {
                        // With Rotation fixed at 0 these reduce to xp = x0·cos(Angle) and yp =
                        // y0·sin(Angle).
                        var xp = x0 * Math.Cos(Angle) * Math.Cos(Rotation) - y0 * Math.Sin(Angle) * Math.Sin(Rotation);
                        var yp = y0 * Math.Cos(Rotation) * Math.Sin(Angle) + x0 * Math.Cos(Angle) * Math.Sin(Rotation);
                        if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Relative)
                            listPoints.Add(new[] { ww.PointsConverter.GetDataX(xp + x), cashItemSeries.settings.relativeDataConverter.Revert(ww.PointsConverter.GetDataY(yp + y)) });
                        else if (cashItemSeries != null && cashItemSeries.settings.DataType == ChartCashItemSeriesDataType.Log)
                            listPoints.Add(new[] { ww.PointsConverter.GetDataX(xp + x), cashItemSeries.settings.logDataConverter.Revert(ww.PointsConverter.GetDataY(yp + y)) });
                        else
                            listPoints.Add(new[] { ww.PointsConverter.GetDataX(xp + x), ww.PointsConverter.GetDataY(yp + y) });
                    }
                }
            }
            return listPoints;
        }

        /// <summary>
        /// Draws the segment between the two anchors with no ray, unless the Fibonacci tool has its
        /// trend line hidden. A tool that is not a BaseFibonacciDataCacheTool still gets the line.
        /// </summary>
        protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
        {
            BaseFibonacciDataCacheTool dct = dataCacheTool as BaseFibonacciDataCacheTool;
            if (dct != null && !dct.TrendLineShowed)
                return;
            if (this.screenPoints == null || this.screenPoints.Length == 0)
            {
                return;
            }
            DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], DrawingRayType.NoRay);
        }
        #endregion
    }
}
