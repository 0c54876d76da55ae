/*
 * Draws a rectangle chart tool from two anchor points and handles its editing and hit testing.
 * Draw first derives the four corners and six extra handles (the other two corners and the four
 * edge midpoints) from the anchors' screen points. It then paints, in order, the optional fill,
 * the outline, optional rays running to the client edges with their own fill and middle lines,
 * price labels, and inner text with a middle line that can break around the text. The corners
 * array filled by Draw is reused by DrawSelection and IsSelectCheck, so both work on the geometry
 * of the last drawn frame. UpdateAdditionalPoints maps a drag of handles 2 to 7 back onto the two
 * anchor data points, which Draw reads on its next call.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using g;
    using System;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer;

    /// <summary>
    /// Anchors 0 and 1 are opposite corners of the rectangle. Handles 2 to 7 are rebuilt on every
    /// Draw and, when dragged, are written back to the anchors through UpdateAdditionalPoints.
    /// </summary>
    public class RectangleToolView : ToolView

    {
        /// <summary>
        /// Handle numbers 2 to 7 match the screenPoints slots that Draw fills and the cases in
        /// UpdateAdditionalPoints, while 0 and 1 are the anchors themselves.
        /// </summary>
        private const int LeftBottomNode = 2;

        private const int RightTopNode = 3;

        private const int TopMiddleNode = 4;

        private const int RightMiddleNode = 5;

        private const int BottomMiddleNode = 6;

        private const int LeftMiddleNode = 7;

        /// <summary>
        /// Null when the tool is not a RectangleDataCacheTool. Every use below checks for null, so
        /// a null value turns off price labels, inner text and middle lines.
        /// </summary>
        private readonly RectangleDataCacheTool rectangleTool;

        /// <summary>
        /// Null when the tool is not a MultiFillableDataCacheTool, in which case no fill is painted
        /// in the body or in the ray bands.
        /// </summary>
        private readonly MultiFillableDataCacheTool fillableTool;

        /// <summary>
        /// Holds the corners in the order (x1,y1), (x1,y2), (x2,y2), (x2,y1), so consecutive
        /// entries form the four sides. Draw overwrites it in place, and every entry is (0,0) until
        /// the first Draw.
        /// </summary>
        private readonly Point[] corners;

        public override string Title
        {
            get
            {
                return qf.낗넂();
            }
        }

        /// <summary>
        /// False whenever rectangleTool is null. Because the property is virtual, a derived view
        /// can change when labels appear.
        /// </summary>
        protected virtual bool ShowPriceLabels
        {
            get
            {
                return rectangleTool != null && rectangleTool.ShowPriceLabels;
            }
        }

        /// <summary>
        /// Either cast may give null, independently of the other; corners is allocated once here
        /// and refilled by each Draw.
        /// </summary>
        public RectangleToolView(DataCacheTool tool) : base(tool)
        {
            corners = new Point[4];

            rectangleTool = tool as RectangleDataCacheTool;
            fillableTool = tool as MultiFillableDataCacheTool;
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            try
            {
                // Anchor 0 supplies x1,y1 and anchor 1 supplies x2,y2. Nothing orders them, so x1
                // may lie right of x2 and y1 below y2.
                int x1 = screenPoints[0][0];
                int y1 = screenPoints[0][1];
                int x2 = screenPoints[1][0];
                int y2 = screenPoints[1][1];
                corners[0] = new Point(x1, y1);
                corners[1] = new Point(x1, y2);
                corners[2] = new Point(x2, y2);
                corners[3] = new Point(x2, y1);
                // Handles 2 and 3 become the remaining two corners, so the base drawing and
                // dragging can use them. This requires screenPoints to hold at least eight pairs.
                screenPoints[2][0] = x1;
                screenPoints[2][1] = y2;
                screenPoints[3][0] = x2;
                screenPoints[3][1] = y1;
                // Midpoints use integer division, e.g. x1=20 and x2=101 give middleX 60. Handles 4
                // to 7 are the midpoints of the y1, x2, y2 and x1 edges, in that order.
                int middleX = (x1 + x2) / 2;
                screenPoints[4][0] = middleX;
                screenPoints[4][1] = y1;
                int middleY = (y1 + y2) / 2;
                screenPoints[5][0] = x2;
                screenPoints[5][1] = middleY;
                screenPoints[6][0] = middleX;
                screenPoints[6][1] = y2;
                screenPoints[7][0] = x1;
                screenPoints[7][1] = middleY;
                // Every fill and line below is clipped against this client rectangle.
                var rectangle = ww.ClientRectangle;

                // The fill is painted before the outline so that the outline lies on top of it.
                if (fillableTool != null)
                {
                    DrawFill(gr, fillableTool, ref rectangle, ref x1, ref y1, ref x2, ref y2, ref middleY);
                }

                난.난낦.낭(gr, dataCacheTool.Pen, corners, rectangle);

                // Draw Left Ray
                if (dataCacheTool.RayType == DrawingRayType.LeftRay || dataCacheTool.RayType == DrawingRayType.DoubleRay)
                {
                    // The left ray is drawn only when x1 lies right of the client's left edge; its
                    // band runs from that edge to x1, between y1 and y2.
                    if (x1 > rectangle.Left)
                    {
                        int rayLeft = rectangle.Left;

                        Point[] leftRay = new Point[]
                        {
                            new Point(rayLeft, y1),
                            new Point(x1, y1),
                            new Point(x1, y2),
                            new Point(rayLeft, y2)
                        };
                        if (fillableTool != null)
                        {
                            // Fills the ray band in the same mode as the body, passing the body's
                            // middleY so that Double mode splits the band at the same height.
                            DrawFill(gr, fillableTool, ref rectangle, ref rayLeft, ref y1, ref x1, ref y2, ref middleY);
                        }

                        // Upper base-line
                        난.난낦.낿(gr, dataCacheTool.PenRay, leftRay[0], leftRay[1], rectangle);
                        // Bottom base-line
                        난.난낦.낿(gr, dataCacheTool.PenRay, leftRay[3], leftRay[2], rectangle);

                        // Middle line
                        if (rectangleTool != null && rectangleTool.MiddleLineStyle.Enabled)
                        {
                            // The middle ray ends at the smaller of x1 and x2, which is the
                            // rectangle's left side.
                            Point pt = x1 > x2 ? new Point(x2, middleY) : new Point(x1, middleY);

                            난.난낦.낿(gr, rectangleTool.MiddleLinePenRay, new Point(rayLeft, middleY), pt, rectangle);
                        }
                    }
                }

                // Draw Right Ray
                if (dataCacheTool.RayType == DrawingRayType.RightRay || dataCacheTool.RayType == DrawingRayType.DoubleRay)
                {
                    // The right ray is drawn only when x2 lies left of the client's right edge;
                    // its band runs from x2 to that edge.
                    if (x2 < rectangle.Right)
                    {
                        int rayRight = rectangle.Right;
                        Point[] rightRay = new Point[]
                        {
                            new Point(x2, y1),
                            new Point(rayRight, y1),
                            new Point(rayRight, y2),
                            new Point(x2, y2)
                        };
                        if (fillableTool != null)
                        {
                            DrawFill(gr, fillableTool, ref rectangle, ref x2, ref y1, ref rayRight, ref y2, ref middleY);
                        }

                        // Upper base-line
                        난.난낦.낿(gr, dataCacheTool.PenRay, rightRay[0], rightRay[1], rectangle);
                        // Bottom base-line
                        난.난낦.낿(gr, dataCacheTool.PenRay, rightRay[3], rightRay[2], rectangle);

                        // Middle line
                        if (rectangleTool != null && rectangleTool.MiddleLineStyle.Enabled)
                        {
                            // The middle ray starts at the larger of x1 and x2, which is the
                            // rectangle's right side.
                            Point pt = x1 < x2 ? new Point(x2, middleY) : new Point(x1, middleY);
                            난.난낦.낿(gr, rectangleTool.MiddleLinePenRay, pt, new Point(rayRight, middleY), rectangle);
                        }

                        // Price labels
                        if (ShowPriceLabels)
                        {
                            // Floating labels are placed near the client's right edge at the
                            // heights y1 and y2 and show the prices of data points 0 and 1.
                            DrawPriceLabel(gr, rectangle, ww, param, x2, y1, dataCacheTool.Points[0][1], DrawingBilletPosition.FloatingRight);
                            DrawPriceLabel(gr, rectangle, ww, param, x2, y2, dataCacheTool.Points[1][1], DrawingBilletPosition.FloatingRight);
                        }
                    }
                }
                else if (ShowPriceLabels)
                {
                    // Reached only when the ray type is neither RightRay nor DoubleRay, and these
                    // fixed labels sit left of x2. A right ray whose x2 is at or beyond the
                    // client's right edge gets no labels at all.
                    DrawPriceLabel(gr, rectangle, ww, param, x2, y1, dataCacheTool.Points[0][1], DrawingBilletPosition.FixedRight);
                    DrawPriceLabel(gr, rectangle, ww, param, x2, y2, dataCacheTool.Points[1][1], DrawingBilletPosition.FixedRight);
                }

                // Inner text and middle line
                if (rectangleTool != null)
                {
                    if (rectangleTool.ShowInnerText)
                    {
                        // Chooses startIndex as the top-left corner and endIndex as the
                        // bottom-right corner for any anchor order, so the layout box gets a
                        // non-negative width and height. E.g. x1=100, y1=50, x2=20, y2=200: x2<x1
                        // and y1<y2, so start is corner 3 (20,50) and end is corner 1 (100,200),
                        // giving a box of 80 by 150.
                        int startIndex = 0;
                        int endIndex = 0;
                        if (corners[2].X < corners[0].X)
                        {
                            if (corners[3].Y < corners[2].Y)
                            {
                                startIndex = 3;
                                endIndex = 1;
                            }
                            else
                            {
                                startIndex = 2;
                                endIndex = 0;
                            }
                        }
                        else if (corners[1].Y < corners[0].Y)
                        {
                            startIndex = 1;
                            endIndex = 3;
                        }
                        else
                        {
                            startIndex = 0;
                            endIndex = 2;
                        }

                        // Skips the text and its middle line when the rectangle lies entirely
                        // outside the client area on any one side.
                        if (!(rectangle.Left > corners[endIndex].X || rectangle.Right < corners[startIndex].X || rectangle.Top > corners[endIndex].Y || rectangle.Bottom < corners[startIndex].Y))
                        {
                            SizeF textSize = gr.MeasureString(rectangleTool.InnerRectText, rectangleTool.InnerTextFont);
                            Rectangle layoutRectangle = new Rectangle(corners[startIndex].X, corners[startIndex].Y, corners[endIndex].X - corners[startIndex].X, corners[endIndex].Y - corners[startIndex].Y);
                            // Top and Bottom each shift the box by half its height, plus half the
                            // text height, plus 2. E.g. a height of 150 and a text height of 14
                            // move the box 75+7+2 = 84 pixels.
                            if (rectangleTool.Position == RectangleDataCacheTool.VerticalAlignment.Top)
                            {
                                layoutRectangle.Y -= (corners[endIndex].Y - corners[startIndex].Y) / 2 + (int)textSize.Height / 2 + 2;
                            }

                            if (rectangleTool.Position == RectangleDataCacheTool.VerticalAlignment.Bottom)
                            {
                                layoutRectangle.Y += (corners[endIndex].Y - corners[startIndex].Y) / 2 + (int)textSize.Height / 2 + 2;
                            }

                            // With Inside text, the middle line is broken around the text, and
                            // only when the text is narrower than the box. Any other position
                            // draws the whole line from x1 to x2.
                            if (rectangleTool.MiddleLineStyle.Enabled)
                            {
                                if (rectangleTool.Position == RectangleDataCacheTool.VerticalAlignment.Inside)
                                {
                                    if ((int)textSize.Width < layoutRectangle.Width)
                                    {
                                        NativeAlignment innerTextAlignment = rectangleTool.InnerTextAlignment;
                                        if (innerTextAlignment == NativeAlignment.Left)
                                        {
                                            난.난낦.낿(gr, rectangleTool.MiddleLinePen, new Point(layoutRectangle.Left + (int)textSize.Width, middleY), new Point(layoutRectangle.Right, middleY), rectangle);
                                        }
                                        else if (innerTextAlignment == NativeAlignment.Center)
                                        {
                                            // Center leaves a gap as wide as the text in the
                                            // middle of the box. E.g. a width of 80 and a text
                                            // width of 30 give the segments Left..Left+25 and
                                            // Right-25..Right.
                                            int halfWidth = layoutRectangle.Width / 2;
                                            int halfTextWidth = (int)textSize.Width / 2;
                                            난.난낦.낿(gr, rectangleTool.MiddleLinePen, new Point(layoutRectangle.Left, middleY), new Point(layoutRectangle.Left + halfWidth - halfTextWidth, middleY), rectangle);
                                            난.난낦.낿(gr, rectangleTool.MiddleLinePen, new Point(layoutRectangle.Right - halfWidth + halfTextWidth, middleY), new Point(layoutRectangle.Right, middleY), rectangle);
                                        }
                                        else if (innerTextAlignment == NativeAlignment.Right)
                                        {
                                            난.난낦.낿(gr, rectangleTool.MiddleLinePen, new Point(layoutRectangle.Left, middleY), new Point(layoutRectangle.Right - (int)textSize.Width, middleY), rectangle);
                                        }
                                    }
                                }
                                else
                                {
                                    난.난낦.낿(gr, rectangleTool.MiddleLinePen, new Point(x1, middleY), new Point(x2, middleY), rectangle);
                                }
                            }

                            // A zero-width box, which happens when x1 equals x2, draws no text.
                            if (layoutRectangle.Width > 0)
                            {
                                gr.DrawString(rectangleTool.InnerRectText, rectangleTool.InnerTextFont, rectangleTool.InnerTextFontBrush, layoutRectangle, rectangleTool.InnerTextStringFormat);
                            }
                        }
                    }
                    else if (rectangleTool.MiddleLineStyle.Enabled)
                    {
                        // Without inner text, the middle line simply spans x1 to x2 at middleY.
                        난.난낦.낿(gr, rectangleTool.MiddleLinePen, new Point(x1, middleY), new Point(x2, middleY), rectangle);
                    }
                }

                // The base drawing runs last, after screenPoints 2 to 7 have been refreshed for
                // this frame.
                base.Draw(gr, ww, param);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Single mode fills the whole quad with one brush. Double mode splits it at middle,
        /// painting top..middle with brush 1 and middle..bottom with brush 2. Any other mode paints
        /// nothing. The ref parameters are only read, never written.
        /// </summary>
        private void DrawFill(Graphics graphics, MultiFillableDataCacheTool tool, ref Rectangle clipRectangle, ref int left, ref int top, ref int right, ref int bottom, ref int middle)
        {
            if (tool == null)
            {
                return;
            }

            MultiFillableToolMode fillableMode = tool.FillableMode;
            if (fillableMode == MultiFillableToolMode.Single)
            {
                Point[] area = new Point[]
                                 {
                                     new Point(left, top),
                                     new Point(left, bottom),
                                     new Point(right, bottom),
                                     new Point(right, top)
                                 };
                난.난낦.낒(graphics, fillableTool.SingleFillBrush, area, clipRectangle);
            }
            else if (fillableMode == MultiFillableToolMode.Double)
            {
                Point[] area = new Point[]
                                 {
                                     new Point(left, top),
                                     new Point(left, middle),
                                     new Point(right, middle),
                                     new Point(right, top)
                                 };
                난.난낦.낒(graphics, fillableTool.DoubleFillBrush1, area, clipRectangle);
                area = new Point[]
                        {
                            new Point(left, middle),
                            new Point(left, bottom),
                            new Point(right, bottom),
                            new Point(right, middle)
                        };
                난.난낦.낒(graphics, fillableTool.DoubleFillBrush2, area, clipRectangle);
            }
        }

        private void DrawPriceLabel(Graphics graphics, Rectangle clientRectangle, ChartWindow window, ChartRendererDrawingAdvancedParams parameters, int x, int y, double price, DrawingBilletPosition position)
        {
            // Draws only when y falls within the client's vertical range; the check is made at the
            // client's own left X.
            if (clientRectangle.Contains(clientRectangle.X, y))
            {
                string text = string.Empty;
                // Windows other than the main window use the enum's zero value, while the main
                // window uses the chart series data type.
                ChartCashItemSeriesDataType dataType = (ChartCashItemSeriesDataType)((window.IsMainWindow) ? (int)parameters.EvnorixChart.cashItemSeriesSettings.DataType : 0);
                switch (dataType)
                {
                case ChartCashItemSeriesDataType.Absolute:
                    {
                        // Absolute prices are rounded to the instrument's tick size before they
                        // are formatted.
                        double roundedPrice = parameters.EvnorixChart.Instrument.RoundPriceToTickSize(price, double.NaN);
                        text = parameters.EvnorixChart.Instrument.FormatPrice(roundedPrice);
                        break;
                    }
                case ChartCashItemSeriesDataType.Relative:
                    // Relative mode shows the converter's result for the price, formatted as text
                    // and followed by a suffix.
                    text = parameters.EvnorixChart.cashItemSeriesSettings.relativeDataConverter.Calculate(price).ToString(qf.낭낥()) + qf.냶냂();
                    break;
                case ChartCashItemSeriesDataType.Log:
                    text = qf.냐();
                    break;
                }

                int labelX = 0;
                int labelY = 0;
                // The label's top sits the text height plus 6 pixels above y. FixedRight puts the
                // label's right end 8 pixels left of x, and FloatingRight puts it 5 pixels inside
                // the client's right edge. Any other position leaves the label at (0,0).
                SizeF textSize = graphics.MeasureString(text, dataCacheTool.Font);
                switch (position)
                {
                case DrawingBilletPosition.FixedRight:
                    labelY = y - (int)textSize.Height - 6;
                    labelX = x - (int)textSize.Width - 8;
                    break;
                case DrawingBilletPosition.FloatingRight:
                    labelY = y - (int)textSize.Height - 6;
                    labelX = clientRectangle.Right - (int)textSize.Width - 5;
                    break;
                }

                // The billet is drawn only while anchor 0's screen X is less than the client
                // width.
                if (screenPoints[0][0] < clientRectangle.Width)
                {
                    DrawBilletWithText(graphics, text, dataCacheTool.Font, new Point(labelX, labelY), default(Color));
                }
            }
        }

        /// <summary>
        /// Copies the dragged handle's data coordinates onto the anchor coordinates that the handle
        /// stands for. A dragged corner moves one coordinate of each anchor, and a dragged edge
        /// midpoint moves one coordinate of one anchor. E.g. LeftBottomNode (2), drawn at (x1,y2),
        /// sets anchor 0's X and anchor 1's Y. Other node numbers change nothing here.
        /// </summary>
        internal override void UpdateAdditionalPoints(ChartWindow owner, int nodeNumber, ChartCashItemSeries cashSettings = null)
        {
            switch (nodeNumber)
            {
            case 2:
                dataCacheTool.Points[0][0] = dataCacheTool.Points[nodeNumber][0];
                dataCacheTool.Points[1][1] = dataCacheTool.Points[nodeNumber][1];
                break;
            case 3:
                dataCacheTool.Points[1][0] = dataCacheTool.Points[nodeNumber][0];
                dataCacheTool.Points[0][1] = dataCacheTool.Points[nodeNumber][1];
                break;
            case 4:
                dataCacheTool.Points[0][1] = dataCacheTool.Points[nodeNumber][1];
                break;
            case 5:
                dataCacheTool.Points[1][0] = dataCacheTool.Points[nodeNumber][0];
                break;
            case 6:
                dataCacheTool.Points[1][1] = dataCacheTool.Points[nodeNumber][1];
                break;
            case 7:
                dataCacheTool.Points[0][0] = dataCacheTool.Points[nodeNumber][0];
                break;
            }
        }

        /// <summary>
        /// When selection is allowed, draws the highlight and then the halo outline over the
        /// corners from the last Draw; the handles are drawn either way.
        /// </summary>
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            try
            {
                if (AllowSelection())
                {
                    난.난낦.낭(gr, dataCacheTool.PenHighlight, corners, ww.ClientRectangle);
                    난.난낦.낭(gr, dataCacheTool.PenHalo, corners, ww.ClientRectangle);
                }

                DrawAllPoints(gr, ww);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Tests the four sides (corner i to i+1, wrapping from 3 back to 0) and then, if enabled,
        /// the middle line, returning on the first hit.
        /// </summary>
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            for (int i = 0; i < corners.Length; i++)
            {
                int next = i + 1 < corners.Length ? i + 1 : 0;
                Point pt = corners[i];
                Point pt2 = corners[next];
                if (IsLineSelected(ref pt, ref pt2, ref x, ref y, ref screenRect))
                {
                    return true;
                }
            }

            if (rectangleTool != null && rectangleTool.MiddleLineStyle.Enabled)
            {
                Point point = corners[0];
                Point point2 = corners[2];
                // The middle line spans the X values of corners 0 and 2 at their mean Y, which
                // matches middleY in Draw.
                int middleY = (point2.Y + point.Y) / 2;
                point = new Point(point.X, middleY);
                point2 = new Point(point2.X, middleY);
                if (IsLineSelected(ref point, ref point2, ref x, ref y, ref screenRect))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// With rays on and a non-vertical segment, IsSelectedLineWithRay is asked first.
        /// Otherwise, or when that test fails, the point counts as a hit if its squared distance to
        /// the segment is at most HitTestSize.
        /// </summary>
        private bool IsLineSelected(ref Point start, ref Point end, ref int x, ref int y, ref Rectangle screenRect)
        {
            return (dataCacheTool.RayType != DrawingRayType.NoRay && start.X != end.X && IsSelectedLineWithRay(start, end, screenRect, x, y)) || ChartMath.CalcDistanceSqrFromPointToSection(start, end, x, y) <= dataCacheTool.HitTestSize;
        }
    }
}
