/*
 * Draws a grid of two perpendicular families of 45-degree lines, spaced about one anchor-to-anchor
 * distance apart, and hit-tests the tool against the segments it drew. DrawGrid turns the offset
 * between the two anchors into one step length shared by both axes and shifts the start point by
 * whole grid cells toward the visible area. It then runs three loops: two draw the rising lines on
 * either side of the start point, and one draws the falling lines. Each segment is stored in
 * cachedHighlightLinesInfo before it is drawn, so IsSelectCheck tests against the grid from the
 * latest Draw or DrawSelection call.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Interfaces;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// GannGrid tool render instance
    /// </summary>
    public class GannGridToolView : ToolView
    {
        /// <inheritdoc />
        public override string Title => g.qf.낗냥();

        /// <summary>
        /// Segments of the last drawn grid, each stored as {x1, y1, x2, y2} in screen pixels.
        /// DrawGrid clears and refills it on every call and IsSelectCheck reads it, so hit-testing
        /// follows whichever of Draw or DrawSelection ran last.
        /// </summary>
        private List<int[]> cachedHighlightLinesInfo;

        /// <summary>
        /// Constructs a graphical representation of a GannGrid object.
        /// </summary>
        /// <param name="dcTool">DataCacheTool</param>
        public GannGridToolView(DataCacheTool dcTool) : base(dcTool)
        {
            cachedHighlightLinesInfo = new List<int[]>();
        }

        /// <summary>
        /// Both steps equal the anchor diagonal times cos(π/4). With anchors 30 px apart
        /// horizontally and 40 px vertically, the diagonal is 50 and each step is 35.
        /// </summary>
        private void DrawGrid(Graphics gr, ChartWindow ww, bool highlight)
        {
            // Any exception, such as a tool that is not a GannGridDataCacheTool, ends drawing
            // silently and leaves in the cache the segments recorded up to that point.
            try
            {
                cachedHighlightLinesInfo.Clear();
                var tool = dataCacheTool as GannGridDataCacheTool;
                var pen = highlight ? tool.PenHighlight : tool.Pen;

                Rectangle clientRect = ww.ClientRectangle;
                double dY = screenPoints[1][1] - screenPoints[0][1];
                double dX = screenPoints[1][0] - screenPoints[0][0];

                // Offsets under 10 px in magnitude become +10. This keeps the steps non-zero for
                // the divisions below, and a near-collapsed tool still draws a visible grid.
                if (Math.Abs(dY) < 10)
                {
                    dY = 10;
                }
                if (Math.Abs(dX) < 10)
                {
                    dX = 10;
                }

                // Math.Atan(1) * 4 / 4 is π/4, so cosine and sine are equal and baseStepX equals
                // baseStepY. Every line therefore runs at 45 degrees.
                double angleOfDiagonal = Math.Atan(1) * 4 / 4;

                double clientDiagonal = Math.Sqrt(dX * dX + dY * dY);

                int baseStepX = Math.Abs((int)(clientDiagonal * Math.Cos(angleOfDiagonal)));
                int baseStepY = Math.Abs((int)(clientDiagonal * Math.Sin(angleOfDiagonal)));

                // Uses integer division. With steps of 35 on an 800 by 400 area this is max(11,
                // 22) * 2 = 44, which bounds the first loop and sets the length of the falling
                // lines.
                int countCoef = Math.Max(clientRect.Height / baseStepY, clientRect.Width / baseStepX) * 2;

                int startY = screenPoints[0][1];
                int startX = screenPoints[0][0];

                // Moves the start point down-right, two steps at a time along the anchor diagonal,
                // until it is no more than two steps left of the area. The next loop moves it up
                // only. Both shifts change x + y or x - y by whole line spacings, so the grid
                // stays aligned to the anchor.
                while (startX < -2 * baseStepX)
                {
                    startX += 2 * baseStepX;
                    startY += 2 * baseStepY;
                }

                while (startY > clientRect.Height + 2 * baseStepY)
                {
                    startY -= 2 * baseStepY;
                }

                int shiftY = startY;
                int shiftX = startX;

                // The pen width, at least 3 px, pushes the top edge up and the right edge out, so
                // segments end just past the visible border instead of short of it.
                var penWidth = pen.Width > 3 ? pen.Width : 3;
                var clientTop = clientRect.Top - penWidth;
                var clientBottom = clientRect.Bottom;
                var clientRight = clientRect.Right + penWidth;

                // Start points step up-left by one step on each axis. The loop continues while
                // either coordinate is still above -step * countCoef.
                while (shiftY > -baseStepY * countCoef || shiftX > -baseStepX * countCoef)
                {
                    double lineStartY = shiftY;
                    double lineNextY = shiftY - baseStepY;
                    double lineStartX = shiftX;
                    double lineNextX = shiftX - baseStepX;
                    double endY = clientTop;

                    // Calculate the x-coordinate of the intersection with the top border
                    double endX = -(endY - lineStartY) * (lineNextX - lineStartX) / (lineNextY - lineStartY) + lineStartX;

                    // With equal steps, endX reduces to lineStartX + lineStartY - clientTop. From
                    // (100, 300) with clientTop at -3, the segment reaches the top at x = 403, so
                    // each drawn line rises to the right.
                    if (endX >= 0 && endX <= clientRight)
                    {
                        cachedHighlightLinesInfo.Add(new[] { (int)lineStartX, (int)lineStartY, (int)endX, (int)endY });
                        DrawLineWithRay(gr, ww, (int)lineStartX, (int)lineStartY, (int)endX, (int)endY, DrawingRayType.NoRay, pen, null, highlight, dataCacheTool.PenHalo);
                    }
                    else
                    {
                        // Calculate the y-coordinate of the intersection with the right border
                        endX = clientRight;
                        // With equal steps, endY is lineStartY - (clientRight - lineStartX). From
                        // (600, 300) with clientRight at 803, the segment ends at (803, 97). If
                        // neither border point is in range, the line is neither drawn nor cached.
                        endY = lineStartY - (endX - lineStartX) * (lineNextY - lineStartY) / (lineNextX - lineStartX);

                        if (endY >= clientTop && endY <= clientBottom)
                        {
                            cachedHighlightLinesInfo.Add(new[] { (int)lineStartX, (int)lineStartY, (int)endX, (int)endY });
                            DrawLineWithRay(gr, ww, (int)lineStartX, (int)lineStartY, (int)endX, (int)endY, DrawingRayType.NoRay, pen, null, highlight, dataCacheTool.PenHalo);
                        }
                    }

                    shiftY -= baseStepY;
                    shiftX -= baseStepX;
                }
                // Continues the same family on the other side of the start point. It begins one
                // step down-right and stops once both coordinates pass the area's height and
                // width.
                shiftY = startY;
                shiftX = startX;
                shiftY += baseStepY;
                shiftX += baseStepX;
                while (shiftY < clientRect.Height || shiftX < clientRect.Width)
                {
                    double lineStartY = shiftY;
                    double lineNextY = shiftY + baseStepY;
                    double lineStartX = shiftX;
                    double lineNextX = shiftX + baseStepX;
                    double endY = clientTop;

                    // Calculate the x-coordinate of the intersection with the top border
                    double endX = -(endY - lineStartY) * (lineNextX - lineStartX) / (lineNextY - lineStartY) + lineStartX;

                    if (endX >= 0 && endX <= clientRight)
                    {
                        cachedHighlightLinesInfo.Add(new[] { (int)lineStartX, (int)lineStartY, (int)endX, (int)endY });
                        DrawLineWithRay(gr, ww, (int)lineStartX, (int)lineStartY, (int)endX, (int)endY, DrawingRayType.NoRay, pen, null, highlight, dataCacheTool.PenHalo);
                    }
                    else
                    {
                        // Calculate the y-coordinate of the intersection with the right border
                        endX = clientRight;
                        endY = lineStartY - (endX - lineStartX) * (lineNextY - lineStartY) / (lineNextX - lineStartX);

                        if (endY >= clientTop && endY <= clientBottom)
                        {
                            cachedHighlightLinesInfo.Add(new[] { (int)lineStartX, (int)lineStartY, (int)endX, (int)endY });
                            DrawLineWithRay(gr, ww, (int)lineStartX, (int)lineStartY, (int)endX, (int)endY, DrawingRayType.NoRay, pen, null, highlight, dataCacheTool.PenHalo);
                        }
                    }
                    shiftY += baseStepY;
                    shiftX += baseStepX;
                }

                // Start points step up-right by (step, -step). Each segment runs from step *
                // countCoef before the start point to twice that after it along the down-right
                // diagonal, about twice the larger area dimension each way. The loop ends when
                // shiftY falls to -clientRect.Width or below.
                shiftY = startY;
                shiftX = startX;
                while (shiftY > -clientRect.Width)
                {
                    cachedHighlightLinesInfo.Add(new[] { shiftX - baseStepX * countCoef, shiftY - baseStepY * countCoef, shiftX + 2 * baseStepX * countCoef, shiftY + 2 * baseStepY * countCoef });
                    DrawLineWithRay(gr, ww, shiftX - baseStepX * countCoef, shiftY - baseStepY * countCoef, shiftX + 2 * baseStepX * countCoef, shiftY + 2 * baseStepY * countCoef, DrawingRayType.NoRay, pen, null, highlight, dataCacheTool.PenHalo);
                    shiftY -= baseStepY;
                    shiftX += baseStepX;
                }
                // Draws one more falling line at the position where the loop stopped.
                cachedHighlightLinesInfo.Add(new[] { shiftX - baseStepX * countCoef, shiftY - baseStepY * countCoef, shiftX + 2 * baseStepX * countCoef, shiftY + 2 * baseStepY * countCoef });
                DrawLineWithRay(gr, ww, shiftX - baseStepX * countCoef, shiftY - baseStepY * countCoef, shiftX + 2 * baseStepX * countCoef, shiftY + 2 * baseStepY * countCoef, DrawingRayType.NoRay, pen, null, highlight, dataCacheTool.PenHalo);
            }
            catch { }
        }
        /// <summary>
        /// Cached segments with both ends at or above y 0, or both at or right of the width, are
        /// skipped. If no segment is hit, a point inside the rectangle spanned by the two anchors
        /// counts only if base.IsSelectCheck also accepts it. Any other anchor count returns false.
        /// </summary>
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            for (int i = 0; i < cachedHighlightLinesInfo.Count; ++i)
            {
                var pointInfo = cachedHighlightLinesInfo[i];
                if (pointInfo[1] <= 0 && pointInfo[3] <= 0) continue;
                if (pointInfo[0] >= screenRect.Width && pointInfo[2] >= screenRect.Width) continue;

                if (IsSelectedLineWithRay(new Point(pointInfo[0], pointInfo[1]), new Point(pointInfo[2], pointInfo[3]), screenRect, x, y))
                {
                    return true;
                }
            }
            if (screenPoints.Length == 2)
            {
                int left = Math.Min(screenPoints[0][0], screenPoints[1][0]);
                int right = Math.Max(screenPoints[0][0], screenPoints[1][0]);
                int top = Math.Min(screenPoints[0][1], screenPoints[1][1]);
                int bottom = Math.Max(screenPoints[0][1], screenPoints[1][1]);

                return x >= left && x <= right && y >= top && y <= bottom && base.IsSelectCheck(x, y, screenRect);
            }

            return false;
        }

        /// <inheritdoc />
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // The grid is drawn before base.Draw, so whatever the base view draws appears on top
            // of it.
            DrawGrid(gr, ww, false);
            base.Draw(gr, ww, param);
        }

        /// <inheritdoc />
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (AllowSelection())
            {
                DrawGrid(gr, ww, true);
            }

            // The anchor points are drawn whether or not selection is allowed; base.DrawSelection
            // is not called.
            DrawAllPoints(gr, ww);
        }

        /// <inheritdoc />
        protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
        {
            // The line between the anchors is drawn only when at least one anchor lies inside the
            // client rectangle.
            if (!ww.ClientRectangle.Contains(screenPoints[0][0], screenPoints[0][1]) && !ww.ClientRectangle.Contains(screenPoints[1][0], screenPoints[1][1]))
                return;

            DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], DrawingRayType.NoRay);
        }
    }
}
