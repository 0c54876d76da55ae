/*
 * Draws a straight two-point line tool with its ray, an optional angle billet at one end and an
 * optional custom-text billet placed along the line. Draw computes the angle, picks the billet's
 * end from BilletPosition and stores the end points in firstBilletCoordsP0/P1 with client-relative
 * Y. For floating positions it passes them to CalculateBilletFloatingPosition, which moves the
 * billet to where the line meets the chart borders and remembers the result in prevPos for later
 * frames. CalculateCustomTextBilletPosition places the custom text by moving along the line and
 * then across it.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.ChartModel;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class LineToolView : ToolView
    {
        /// <summary>
        /// Refreshed on each Draw and read by CalculateCustomTextBilletPosition, so that method
        /// relies on Draw having set it first.
        /// </summary>
        private LineDataCacheTool lineDataCacheTool;
        /// <summary>
        /// Line end points with the client rectangle's top subtracted from Y. Draw writes them and
        /// CalculateBilletFloatingPosition reads them.
        /// </summary>
        private Point firstBilletCoordsP0;
        private Point firstBilletCoordsP1;
        /// <summary>
        /// Last border-snapped billet position, with client-relative Y. It is reused when the line
        /// ends near a side edge without crossing the snapping line.
        /// </summary>
        private Point prevPos;

        public override string Title => "Line";

        public LineToolView(DataCacheTool tool) : base(tool)
        {
            // Draw fills two billet slots: billetRects[0] for the angle and billetRects[1] for the
            // custom text.
            this.BilletsCount = 2;
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Any exception during drawing is caught and ignored, so a failing frame is simply
            // left partly drawn.
            try
            {
                // If the cache tool is not a LineDataCacheTool, nothing is drawn, not even
                // base.Draw.
                this.lineDataCacheTool = this.dataCacheTool as LineDataCacheTool;
                if (this.lineDataCacheTool == null)
                {
                    return;
                }

                DrawLineWithRay(gr, ww, this.screenPoints[0][0], this.screenPoints[0][1], this.screenPoints[1][0],
                    this.screenPoints[1][1], this.dataCacheTool.RayType, this.dataCacheTool.Pen,
                    this.dataCacheTool.PenRay);

                // This block is skipped when both points coincide, where the slope would be 0/0.
                if (this.screenPoints[0][0] != this.screenPoints[1][0] ||
                    this.screenPoints[0][1] != this.screenPoints[1][1])
                {
                    // Screen Y grows downward, so the slope's sign is inverted. For example, P0
                    // (100,200) and P1 (200,100) give -(100)/(-100) = 1, and atan 1 = 45°. A
                    // vertical line gives an infinite slope and ±90°.
                    var angle = (int)Math.Round(Math.Atan(-(double)(this.screenPoints[0][1] - this.screenPoints[1][1]) /
                                                 (this.screenPoints[0][0] - this.screenPoints[1][0])) * 180 / Math.PI); // Angle in degrees inverted
                    // In other formats the billet is still drawn, with empty text.
                    var text = this.lineDataCacheTool.dataFormat == LineDataCacheTool.DataFormat.Degree
                        ? angle.ToString() + "°"
                        : string.Empty;

                    Point coords;
                    int smallX;
                    int smallY;
                    int bigX;
                    int bigY;

                    // For right positions, small is the leftmost point and big the rightmost, and
                    // the billet sits right of and below the right end. For example, bigX 300,
                    // halo width 4 and text width 30 give x = 300 - 2 - 2 + 30 - 10 = 316. When
                    // both X values are equal, small and big are both point 1.
                    if (this.lineDataCacheTool.BilletPosition == DrawingBilletPosition.FloatingRight
                        || this.lineDataCacheTool.BilletPosition == DrawingBilletPosition.FixedRight)
                    {
                        smallX = this.screenPoints[0][0] < this.screenPoints[1][0]
                            ? this.screenPoints[0][0]
                            : this.screenPoints[1][0];
                        smallY = this.screenPoints[0][0] < this.screenPoints[1][0]
                            ? this.screenPoints[0][1]
                            : this.screenPoints[1][1];
                        bigX = this.screenPoints[0][0] > this.screenPoints[1][0]
                            ? this.screenPoints[0][0]
                            : this.screenPoints[1][0];
                        bigY = this.screenPoints[0][0] > this.screenPoints[1][0]
                            ? this.screenPoints[0][1]
                            : this.screenPoints[1][1];
                        coords = new Point(bigX - (int)(this.dataCacheTool.PenHalo.Width / 2) - 2
                                           + (int)gr.MeasureString(text, this.lineDataCacheTool.Font).Width - 10,
                            bigY + (int)(this.dataCacheTool.PenHalo.Width / 2));
                    }
                    else
                    {
                        // For left positions the roles swap: big is the leftmost point, and the
                        // billet sits left of it by the text width and above it by half the halo
                        // width.
                        smallX = this.screenPoints[0][0] > this.screenPoints[1][0]
                            ? this.screenPoints[0][0]
                            : this.screenPoints[1][0];
                        smallY = this.screenPoints[0][0] > this.screenPoints[1][0]
                            ? this.screenPoints[0][1]
                            : this.screenPoints[1][1];
                        bigX = this.screenPoints[0][0] < this.screenPoints[1][0]
                            ? this.screenPoints[0][0]
                            : this.screenPoints[1][0];
                        bigY = this.screenPoints[0][0] < this.screenPoints[1][0]
                            ? this.screenPoints[0][1]
                            : this.screenPoints[1][1];
                        coords = new Point(bigX - (int)(this.dataCacheTool.PenHalo.Width / 2) - 2
                                           - (int)gr.MeasureString(text, this.lineDataCacheTool.Font).Width - 10,
                            bigY - (int)(this.dataCacheTool.PenHalo.Width / 2));
                    }

                    // Stored relative to the client rectangle's top because the border lines in
                    // CalculateBilletFloatingPosition start at y 0.
                    this.firstBilletCoordsP0 = new Point(smallX, smallY - ww.ClientRectangle.Y);
                    this.firstBilletCoordsP1 = new Point(bigX, bigY - ww.ClientRectangle.Y);
                    if (this.lineDataCacheTool.ShowLabel)
                    {
                        if (this.lineDataCacheTool.BilletPosition == DrawingBilletPosition.FloatingLeft
                            || this.lineDataCacheTool.BilletPosition == DrawingBilletPosition.FloatingRight)
                        {
                            // billetRects[0] here is the rectangle from the previous draw, so the
                            // billet size used for snapping lags one frame.
                            coords = this.CalculateBilletFloatingPosition(coords, this.billetRects[0],
                                ww.ClientRectangle, angle, this.lineDataCacheTool.BilletPosition);
                        }

                        // The angle billet is drawn only when at least one end point is inside the
                        // client area. Otherwise billetRects[0] keeps its previous value.
                        if (ww.ClientRectangle.Contains(new Point(this.screenPoints[0][0], this.screenPoints[0][1]))
                            || ww.ClientRectangle.Contains(this.screenPoints[1][0], this.screenPoints[1][1]))
                        {
                            this.billetRects[0] =
                                this.DrawBilletWithText(gr, text, this.dataCacheTool.Font, coords, Color.Empty);
                        }

                        if (!string.IsNullOrEmpty(this.lineDataCacheTool.CustomText))
                        {
                            // The custom-text billet is drawn whatever the end points' visibility,
                            // rotated by -angle.
                            var customTextCoords = this.CalculateCustomTextBilletPosition(gr);
                            this.billetRects[1] = this.DrawBilletWithText(gr, this.lineDataCacheTool.CustomText,
                                this.dataCacheTool.Font, customTextCoords, -angle, customTextCoords, Color.Empty);
                        }
                    }
                }

                // Base drawing runs after the line and billets, and only if none of the steps
                // above threw.
                base.Draw(gr, ww, param);
            }
            catch (Exception)
            {
                // Ignored
            }
        }

        #region Private methods

        /// <summary>
        /// Calculates billet coordinate depending it's billetPosition
        /// </summary>
        /// <param name="billetCoords">Old coordinates of billet</param>
        /// <param name="billetrect">Billet bounds</param>
        /// <param name="clientRect">Client bounds of chart drawing area</param>
        /// <param name="angle">Rotation angle</param>
        /// <param name="billetPosition">position</param>
        /// <returns>New calculated coordinates</returns>
        protected Point CalculateBilletFloatingPosition(Point billetCoords, Rectangle billetrect,
            Rectangle clientRect, int angle, DrawingBilletPosition billetPosition)
        {
            // These are the snapping lines: a vertical one a billet width right of the left edge,
            // the top edge (y 0), the bottom edge (y Height), and a vertical one a billet width
            // plus 8 px left of the right edge. Only linelVertUp and linelVertDown add
            // clientRect.Left; the others start at 0.
            var linelVertUp = new PointF(clientRect.Left + billetrect.Width, 0);
            var linelVertDown = new PointF(clientRect.Left + billetrect.Width, clientRect.Height);
            var linelHorizTop = new PointF(0, 0);
            var linelHorizBottom = new PointF(clientRect.Width, 0);
            var lineLeft = new PointF(0, clientRect.Height);
            var lineRight = new PointF(clientRect.Width, clientRect.Height);
            var lineRightVertUp = new PointF(clientRect.Width - billetrect.Width - 8, 0);
            var lineRightVertDown = new PointF(clientRect.Width - billetrect.Width - 8, clientRect.Height);
            var intersection = new PointF();
            // Set whenever a border rule fires. It later triggers adding the window's top offset
            // back to Y.
            bool hitBorder = false;

            // The top edge applies only when the billet's Y is at or above the client top.
            // FloatingLeft moves only for a negative angle, ending with its right side at the
            // crossing. FloatingRight starts at the crossing for a positive angle and ends at it
            // otherwise.
            if (ChartMath.FindLinesIntersection(linelHorizTop, linelHorizBottom, this.firstBilletCoordsP0,
                    this.firstBilletCoordsP1, out intersection))
            {
                if (billetCoords.Y <= clientRect.Top)
                {
                    if (angle < 0 && billetPosition == DrawingBilletPosition.FloatingLeft)
                    {
                        billetCoords.X = (int)intersection.X - billetrect.Width;
                        billetCoords.Y = (int)intersection.Y;
                    }
                    else if (billetPosition == DrawingBilletPosition.FloatingRight)
                    {
                        if (angle > 0)
                        {
                            billetCoords.X = (int)intersection.X;
                        }
                        else
                        {
                            billetCoords.X = (int)intersection.X - billetrect.Width;
                        }

                        billetCoords.Y = (int)intersection.Y;
                    }

                    this.prevPos = billetCoords;
                    hitBorder = true;
                }
            }

            // At the bottom edge, Y is first clamped so the billet fits above the bottom. If the
            // line crosses the bottom edge, the billet goes just above the crossing. X then moves
            // only for FloatingLeft with a positive angle (ending at the crossing) or
            // FloatingRight with a negative angle (starting at it).
            if (billetCoords.Y + billetrect.Height >= clientRect.Bottom)
            {
                billetCoords.Y = clientRect.Bottom - billetrect.Height;
                if (ChartMath.FindLinesIntersection(lineLeft, lineRight, this.firstBilletCoordsP0,
                        this.firstBilletCoordsP1, out intersection))
                {
                    billetCoords.Y = (int)intersection.Y - billetrect.Height;
                    if (billetPosition == DrawingBilletPosition.FloatingLeft && angle > 0)
                    {
                        billetCoords.X = (int)intersection.X - billetrect.Width;
                    }
                    else if (billetPosition == DrawingBilletPosition.FloatingRight && angle < 0)
                    {
                        billetCoords.X = (int)intersection.X;
                    }

                    this.prevPos = billetCoords;
                    hitBorder = true;
                }
            }

            // The left vertical line affects only FloatingLeft. The billet ends at the crossing,
            // sitting above it for a positive angle and below it otherwise.
            if (ChartMath.FindLinesIntersection(linelVertUp, linelVertDown, this.firstBilletCoordsP0,
                    this.firstBilletCoordsP1, out intersection))
            {
                if (billetPosition == DrawingBilletPosition.FloatingLeft)
                {
                    billetCoords.X = (int)intersection.X - billetrect.Width;
                    if (angle > 0)
                    {
                        billetCoords.Y = (int)intersection.Y - billetrect.Height;
                    }
                    else
                    {
                        billetCoords.Y = (int)intersection.Y;
                    }

                    this.prevPos = billetCoords;
                    hitBorder = true;
                }
            }
            else if (this.firstBilletCoordsP0.X < billetrect.Width
                     && billetPosition == DrawingBilletPosition.FloatingLeft)
            {
                // When there is no crossing on the left line but the line's first end is within a
                // billet width of the left, the last snapped position is reused.
                billetCoords = this.prevPos;
                hitBorder = true;
            }

            // The right vertical line affects only FloatingRight. The billet starts 7 px right of
            // the crossing, below it for a positive angle and above it otherwise.
            if (ChartMath.FindLinesIntersection(lineRightVertUp, lineRightVertDown, this.firstBilletCoordsP0,
                    this.firstBilletCoordsP1, out intersection))
            {
                if (billetPosition == DrawingBilletPosition.FloatingRight)
                {
                    if (angle > 0)
                    {
                        billetCoords.X = (int)intersection.X + 7; // Magic number 7. It from comparison with NinjaTrader indentation.
                        billetCoords.Y = (int)intersection.Y;
                    }
                    else
                    {
                        billetCoords.X = (int)intersection.X + 7;
                        billetCoords.Y = (int)intersection.Y - billetrect.Height;
                    }

                    this.prevPos = billetCoords;
                    hitBorder = true;
                }
            }
            else if (clientRect.Width - this.firstBilletCoordsP1.X < billetrect.Width
                     && billetPosition == DrawingBilletPosition.FloatingRight)
            {
                // The same reuse of prevPos applies when the line's second end is within a billet
                // width of the right edge and no crossing was found.
                billetCoords = this.prevPos;
                hitBorder = true;
            }

            // Snapped positions, including a reused prevPos, are client-relative, so the window's
            // top offset is added back. If no rule fired, the input coordinates are returned with
            // only the bottom clamp applied.
            if (hitBorder)
            {
                billetCoords.Y += clientRect.Y;
            }

            return billetCoords;
        }

        /// <summary>
        /// Returns the custom-text anchor by walking hw pixels along the line from its left end and
        /// then hh pixels across it, with both offsets picked from CustomTextLabelAlignment.
        /// </summary>
        protected Point CalculateCustomTextBilletPosition(Graphics gr)
        {
            // (x0,y0) is the left end and (x1,y1) the right end. When both X values are equal,
            // point 1 becomes the start and point 0 the end.
            double x0 = this.screenPoints[0][0] < this.screenPoints[1][0]
                ? this.screenPoints[0][0]
                : this.screenPoints[1][0];
            double y0 = this.screenPoints[0][0] < this.screenPoints[1][0]
                ? this.screenPoints[0][1]
                : this.screenPoints[1][1];

            double x1 = this.screenPoints[0][0] >= this.screenPoints[1][0]
                ? this.screenPoints[0][0]
                : this.screenPoints[1][0];
            double y1 = this.screenPoints[0][0] >= this.screenPoints[1][0]
                ? this.screenPoints[0][1]
                : this.screenPoints[1][1];

            var tangens = (y0 - y1) / (x0 - x1);
            if (tangens == double.NaN)
                return new Point(); // tangens == double.NaN when the billet has been moved very fast with the mouse. Its should not be visible because he only occur once

            // A vertical line gives an infinite slope. Negating it turns +∞ into -∞ and back,
            // which flips the sign of the atan angles below.
            tangens = double.IsInfinity(tangens) ? -tangens : tangens;

            // The segment length in pixels, from which the along-line offset is taken.
            var textLength = Math.Sqrt(Math.Pow(x1 - x0, 2) + Math.Pow(y1 - y0, 2));

            var textWithPen = gr.MeasureString(this.lineDataCacheTool.CustomText, this.lineDataCacheTool.Font);

            double hw = 0;
            // hw is the distance along the line: 0 for left, half the spare length for center and
            // all of it for right, with 6 px of padding. For example, length 200 and text width 50
            // give 72 for center and 144 for right.
            switch (this.lineDataCacheTool.CustomTextLabelAlignment)
            {
                case LineDataCacheTool.LineLabelPosition.TopLeft:
                case LineDataCacheTool.LineLabelPosition.MiddleLeft:
                case LineDataCacheTool.LineLabelPosition.BottomLeft:
                    hw = 0;
                    break;
                case LineDataCacheTool.LineLabelPosition.TopCenter:
                case LineDataCacheTool.LineLabelPosition.MiddleCenter:
                case LineDataCacheTool.LineLabelPosition.BottomCenter:
                    hw = (textLength - textWithPen.Width - 6) / 2;
                    break;
                case LineDataCacheTool.LineLabelPosition.TopRight:
                case LineDataCacheTool.LineLabelPosition.MiddleRight:
                case LineDataCacheTool.LineLabelPosition.BottomRight:
                    hw = textLength - textWithPen.Width - 6;
                    break;
            }

            // hh is the offset across the line: text height plus 8 px for top, half of the height
            // plus 3 for middle, and -5 for bottom.
            double hh = 0;
            switch (this.lineDataCacheTool.CustomTextLabelAlignment)
            {
                case LineDataCacheTool.LineLabelPosition.TopLeft:
                case LineDataCacheTool.LineLabelPosition.TopCenter:
                case LineDataCacheTool.LineLabelPosition.TopRight:
                    hh = textWithPen.Height + 3 + 5;
                    break;
                case LineDataCacheTool.LineLabelPosition.MiddleLeft:
                case LineDataCacheTool.LineLabelPosition.MiddleCenter:
                case LineDataCacheTool.LineLabelPosition.MiddleRight:
                    hh = (textWithPen.Height + 3) / 2;
                    break;
                case LineDataCacheTool.LineLabelPosition.BottomLeft:
                case LineDataCacheTool.LineLabelPosition.BottomCenter:
                case LineDataCacheTool.LineLabelPosition.BottomRight:
                    hh = -5;
                    break;
            }

            var textA = Math.Atan(tangens);
            var textdx = x0 + hw * Math.Cos(textA);
            var textdy = y0 + hw * Math.Sin(textA);

            // hh is negated for slopes of 0 or below, where atan(-1 / tangens) lands on the other
            // side of zero. This keeps the sign of the vertical offset the same for rising and
            // falling lines.
            hh = tangens <= 0 ? -hh : hh;
            var hA = Math.Atan(-1 / tangens);
            var texthx = textdx + hh * Math.Cos(hA);
            var texthy = textdy + hh * Math.Sin(hA);

            // Both coordinates are truncated toward zero.
            return new Point((int)texthx, (int)texthy);
        }

        #endregion
    }
}
