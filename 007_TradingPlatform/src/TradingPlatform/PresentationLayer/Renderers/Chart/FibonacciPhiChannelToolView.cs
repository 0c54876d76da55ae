/*
 * Draws a Fibonacci channel from three anchors. The first two anchors set the direction of a base
 * line, and the third sets the channel width as its perpendicular offset from that line. Each
 * enabled level is a line parallel to the base, moved by Level times that offset. Each line
 * carries a rotated caption billet, either fixed at one end or floated to where the line meets the
 * chart edge. A draw stores each level's endpoints, billet anchor and billet rectangle, plus the
 * shared position, shift and angle fields, and both hit tests read these back from the last draw.
 */
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class FibonacciPhiChannelToolView : ToolView
{
    public override string Title => Rs.FibonacciPhiChannel;

    /// <summary>
    /// The point each billet is rotated about, by level index. It starts with seven empty points,
    /// and every draw replaces it with one entry per level option.
    /// </summary>
    private System.Drawing.Point[] billetCoords = new System.Drawing.Point[7];

    public FibonacciPhiChannelToolView(DataCacheTool dcTool)
        : base(dcTool)
    {
    }

    /// <summary>
    /// Tests each enabled level's stored endpoints first, then the line from the first to the third
    /// anchor, then the base check.
    /// </summary>
    public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
    {
        FibonacciLevelOptions[] levelsOptions = (dataCacheTool as FibonacciPhiChannelDataCacheTool).levelsOptions;
        foreach (FibonacciLevelOptions levelOption in levelsOptions)
        {
            if (levelOption.IsEnabled && levelOption.screenPoints != null && IsSelectedLineWithRay(new Point(levelOption.screenPoints[0], levelOption.screenPoints[1]),
                                      new Point(levelOption.screenPoints[2], levelOption.screenPoints[3]), screenRect, x,
                                      y))
            {
                return true;
            }
        }

        if (IsSelectedLineWithRay(new Point(screenPoints[0][0], screenPoints[0][1]),
                                  new Point(screenPoints[2][0], screenPoints[2][1]), screenRect, x, y))
        {
            return true;
        }

        return base.IsSelectCheck(x, y, screenRect);
    }
    private enum PItemBilletPosition
    {
        PosLeft = 0,
        PosRight = 1
    }

    private enum PItemShift
    {
        ShiftDown = 0,
        ShiftUp = 1
    }

    /// <summary>
    /// Set on every draw. billetAngle is also read by BilletIsSelectCheck.
    /// </summary>
    private PItemBilletPosition pItemPosition;
    private PItemShift pItemShift;
    private double billetAngle;

    private void DisplayStyle1(Graphics gr, ChartWindow ww, bool isSelected)
    {
        FibonacciPhiChannelDataCacheTool dc = dataCacheTool as FibonacciPhiChannelDataCacheTool;
        FibonacciLevelOptions[] levelsOptions = dc.levelsOptions;

        _ = isSelected ? dc.PenHighlight : dc.Pen;
        _ = isSelected ? dc.FontBrushHighlight : dc.FontBrush;
        _ = dc.Font;
        DrawingRayType rayType = dc.RayType;

        // Sizes the billet slots by every level option, enabled or not, so they match the level
        // index i.
        BilletsCount = levelsOptions.Length;
        billetCoords = new System.Drawing.Point[levelsOptions.Length];

        double x = screenPoints[0][0];
        double y = screenPoints[0][1];
        double x2 = screenPoints[1][0];
        double y2 = screenPoints[1][1];
        double x3 = screenPoints[2][0];
        double y3 = screenPoints[2][1];

        // Позиция подписей левый-правый
        if (x < x2)
        {
            // The first anchor is left of the second, so pt1 is each level line's left end on
            // screen; with PosRight, pt2 is.
            pItemPosition = PItemBilletPosition.PosLeft;
        }
        else
        {
            pItemPosition = PItemBilletPosition.PosRight;
        }

        // Смещенеи "вверх-вниз" канала за счет третьей точки.
        if (y > y3)
        {
            // ShiftDown is chosen when the third anchor is higher on screen (smaller Y) than the
            // first.
            pItemShift = PItemShift.ShiftDown;
        }
        else
        {
            pItemShift = PItemShift.ShiftUp;
        }

        // The base line's angle to the horizontal in degrees. It is positive when the second
        // anchor is lower on screen. Anchors (0,0) and (100,100) give acos(100 / 141.4) = +45.
        billetAngle = Math.Acos(Math.Abs((x2 - x) / Math.Sqrt(Math.Pow(x2 - x, 2) + Math.Pow(y2 - y, 2)))) * 180 / Math.PI * (y < y2 ? 1 : -1);

        //треугольник xyPoint; x2y2Point; x3y3Point
        double xyx3y3 = Math.Sqrt((y3 - y) * (y3 - y) + (x3 - x) * (x3 - x));
        // xyx3y3 is the first-to-third distance, xyx2y2 the second-to-third distance and x2y2xy
        // the first-to-second distance.
        double xyx2y2 = Math.Sqrt((y3 - y2) * (y3 - y2) + (x3 - x2) * (x3 - x2));
        double x2y2xy = Math.Sqrt((y - y2) * (y - y2) + (x - x2) * (x - x2));


        //высота л-ника, опущеная из р. xPoint, yPoint
        double dh = (x2y2xy * x2y2xy + xyx3y3 * xyx3y3 - xyx2y2 * xyx2y2) / (2 * x2y2xy);
        //второй катет перпендикуляра
        double dcLeg = x2y2xy - dh;
        //точка пересечения высоты с x2Point
        double px = (dh * x2 + dcLeg * x) / (dh + dcLeg);
        //точка пересечения высоты с y2Point
        double py = (dh * y2 + dcLeg * y) / (dh + dcLeg);


        // By the law of cosines, dh is the projection of first→third onto the base line, so (px,
        // py) is the foot of the perpendicular from the third anchor. (dx, dy) is the first anchor
        // moved by the vector from that foot to the third anchor. For anchors (0,0), (100,0) and
        // (30,40), dh = (10000 + 2500 − 6500) / 200 = 30, so the foot is (30,0) and (dx, dy) is
        // (0,40).
        double dx = x - (px - x3);
        double dy = y - (py - y3);
        // Level lines are drawn only when the third anchor lies off the base line by more than the
        // tolerance. Otherwise nothing is drawn for any level.
        if (Math.Abs(px - x3) > 0.000001 || Math.Abs(py - y3) > 0.000001) //радиус задает ширину канала
        {
            // d is the channel width, 40 in the example above.
            double d = Math.Sqrt((dx - x) * (dx - x) + (dy - y) * (dy - y));
            for (int i = 0; i < levelsOptions.Length; i++)
            {
                FibonacciLevelOptions levelOption = levelsOptions[i];
                if (!levelOption.IsEnabled)
                {
                    continue;
                }

                BaseFibonacciDataCacheTool.FibLineStyle style = dc.GetFibLineStyle(isSelected, levelsOptions, i);

                // dh and dcLeg are reused as weights summing to d, which makes the start point the
                // first anchor plus Level × (dx − x, dy − y). Level 0 lies on the base line and
                // Level 1 passes through (dx, dy). In the example, Level 0.5 gives (0,20).
                dh = d * levelOption.Level;
                dcLeg = d - dh;
                double XmiddleLine = 0;
                if (dh + dcLeg != 0)
                {
                    XmiddleLine = (dh * dx + dcLeg * x) / (dh + dcLeg);
                }
                double YmiddleLine = 0;
                if (dh + dcLeg != 0)
                {
                    YmiddleLine = (dh * dy + dcLeg * y) / (dh + dcLeg);
                }
                // The second endpoint moves the start by the base line's X span and follows the
                // base slope. That keeps each level line parallel to the base and as wide as it.
                double X2middleLine = XmiddleLine + (x2 - x);
                double Y2middleLine = 0;
                if (x2 - x != 0)
                {
                    Y2middleLine = YmiddleLine + (X2middleLine - XmiddleLine) * (y2 - y) / (x2 - x);
                }

                // No offset: each level line stays where it is computed, and screenPoints match
                // the drawing.
                double Y = 0;
                double X = 0;

                // These endpoints are what IsSelectCheck hit-tests.
                levelOption.screenPoints = new int[] { (int)(XmiddleLine - X), (int)(YmiddleLine - Y), (int)(X2middleLine - X), (int)(Y2middleLine - Y) };

                
                DrawLineWithRay(gr, ww, XmiddleLine - X, YmiddleLine - Y, X2middleLine - X, Y2middleLine - Y, rayType, style.LinePen, style.RayPen, isSelected, dataCacheTool.PenHalo);

                string displayText;
                // Only the Percent variant shows text. Otherwise the billet is still placed, but
                // with empty text.
                if (((FibonacciPhiChannelDataCacheTool)dataCacheTool).displayVariants == DataDisplayVariants.Percent)
                {
                    displayText = FormatFibonacciText(levelsOptions[i].Level, dataCacheTool.Points, dataCacheTool.Symbol.Name);
                }
                else
                {
                    displayText = string.Empty;
                }

                SolidBrush solidBrush = new SolidBrush((Color)style.CaptionFontColor);
                SizeF sizeF = gr.MeasureString(displayText, style.CaptionFont);

                PointF intersectionPoint = (PointF)Point.Empty;
                Point pt1 = new Point((int)(XmiddleLine - X), (int)(YmiddleLine - Y));
                Point pt2 = new Point((int)(X2middleLine - X), (int)(Y2middleLine - Y));
                // Four candidate caption positions. pos1 and pos2 sit left of pt1, and pos3 and
                // pos4 sit right of pt2. pos1 and pos3 are roughly centred on the line's Y, while
                // pos2 and pos4 are lifted a full caption height plus 6 px above it.
                Point pos1 = new System.Drawing.Point(pt1.X - (int)sizeF.Width - 14, pt1.Y - (int)(sizeF.Height / 2f + 2f));
                Point pos2 = new System.Drawing.Point(pt1.X - (int)sizeF.Width - 5, pt1.Y - (int)sizeF.Height - 6);
                Point pos3 = new System.Drawing.Point(pt2.X + 5, pt2.Y - (int)sizeF.Height / 2 - 2);
                Point pos4 = new System.Drawing.Point(pt2.X + 5, pt2.Y - (int)sizeF.Height - 6);
                // Only these four billet positions draw a billet; any other value draws none for
                // this level.
                switch (dataCacheTool.BilletPosition)
                {
                    case DrawingBilletPosition.FixedLeft:
                    case DrawingBilletPosition.FloatingLeft:
                        Point positionLinePointLeft;
                        // When a ray extends past the left side, the lifted variant is used.
                        if (dc.RayType == DrawingRayType.LeftRay || dc.RayType == DrawingRayType.DoubleRay)
                        {
                            positionLinePointLeft = pItemPosition == PItemBilletPosition.PosLeft ? pos2 : pos4;
                        }
                        else
                        {
                            positionLinePointLeft = pItemPosition == PItemBilletPosition.PosLeft ? pos1 : pos3;
                        }

                        // The line end on the chosen side becomes the rotation anchor, unless a
                        // floating crossing replaces it.
                        Point point = pItemPosition == PItemBilletPosition.PosLeft ? pt1 : pt2;

                        billetCoords[i] = point;
                        if (dc.BilletPosition == DrawingBilletPosition.FloatingLeft)
                        {
                            // Points are passed relative to the client top, and the crossing is
                            // shifted back afterwards. billetRects[i] still holds the rectangle
                            // from the previous draw, because it is reassigned only at the end of
                            // this case.
                            positionLinePointLeft = CalculateBilletFloatingPosition(positionLinePointLeft, new Point((int)(XmiddleLine - X), (int)(YmiddleLine - Y) - ww.ClientRectangle.Y),
                                new Point((int)(X2middleLine - X), (int)(Y2middleLine - Y) - ww.ClientRectangle.Y),
                                billetRects[i], ww.ClientRectangle, dataCacheTool.BilletPosition, billetAngle, out intersectionPoint);

                            if (intersectionPoint != (PointF)Point.Empty)
                            {
                                intersectionPoint.Y += ww.ClientRectangle.Y;
                                billetCoords[i] = Point.Round(intersectionPoint);
                            }
                        }

                        // ShiftUp is set exactly when y <= y3, so this test and the next one cover
                        // complementary cases. With PosRight and no crossing, the billet moves
                        // left by exactly one billet width plus 10.
                        if (pItemPosition == PItemBilletPosition.PosRight && pItemShift == PItemShift.ShiftUp && intersectionPoint == Point.Empty)
                        {
                            positionLinePointLeft.X -= billetRects[i].Width + 10;
                        }
                        if (pItemPosition == PItemBilletPosition.PosRight && y > y3 && intersectionPoint == Point.Empty)
                        {
                            positionLinePointLeft.X -= billetRects[i].Width + 10;
                        }
                        // Draws the billet rotated by the base angle about billetCoords[i]. The
                        // returned rectangle feeds the hit test and the next floating calculation.
                        billetRects[i] = DrawBilletWithText(gr, displayText, style.CaptionFont, positionLinePointLeft, (int)billetAngle, billetCoords[i], style.CaptionFontColor);
                        break;
                    case DrawingBilletPosition.FixedRight:
                    case DrawingBilletPosition.FloatingRight:
                        Point positionLinePointRight;
                        if (dc.RayType == DrawingRayType.RightRay || dc.RayType == DrawingRayType.DoubleRay)
                        {
                            positionLinePointRight = pItemPosition == PItemBilletPosition.PosLeft ? pos4 : pos2;
                        }
                        else
                        {
                            positionLinePointRight = pItemPosition == PItemBilletPosition.PosLeft ? pos3 : pos1;
                        }

                        // Mirror of the left case: the line's right end on screen is pt2 for
                        // PosLeft and pt1 for PosRight.
                        Point pt = pItemPosition == PItemBilletPosition.PosLeft ? pt2 : pt1;

                        billetCoords[i] = pt;
                        if (dc.BilletPosition == DrawingBilletPosition.FloatingRight)
                        {
                            positionLinePointRight = CalculateBilletFloatingPosition(positionLinePointRight, new Point((int)(XmiddleLine - X), (int)(YmiddleLine - Y) - ww.ClientRectangle.Y),
                                new Point((int)(X2middleLine - X), (int)(Y2middleLine - Y) - ww.ClientRectangle.Y), billetRects[i], ww.ClientRectangle, dataCacheTool.BilletPosition, billetAngle, out intersectionPoint);
                            if (intersectionPoint != (PointF)Point.Empty)
                            {
                                intersectionPoint.Y += ww.ClientRectangle.Y;
                                billetCoords[i] = Point.Round(intersectionPoint);
                            }
                        }

                        // As on the left, exactly one of this test and the next applies, here
                        // moving the billet right by one billet width plus 10.
                        if (pItemPosition == PItemBilletPosition.PosRight && y > y3 && intersectionPoint == Point.Empty)
                        {
                            positionLinePointRight.X += billetRects[i].Width + 10;
                        }

                        if (pItemPosition == PItemBilletPosition.PosRight && pItemShift == PItemShift.ShiftUp && intersectionPoint == Point.Empty)
                        {
                            positionLinePointRight.X += billetRects[i].Width + 10;
                        }
                        billetRects[i] = DrawBilletWithText(gr, displayText, style.CaptionFont, positionLinePointRight, (int)billetAngle, billetCoords[i], style.CaptionFontColor);
                        break;
                }
            }
        }
    }

    /// <summary>
    /// Builds four guide lines, each inset by the billet width from an edge of the client area:
    /// left, right, top and bottom. It tests them in that order, and a later match overrides an
    /// earlier one. The left guide applies only to FloatingLeft with the billet at or past the left
    /// edge, and the right guide only to FloatingRight at or past the right edge. Top and bottom
    /// apply to both. If nothing matches, the input position comes back unchanged and the out point
    /// stays (0,0).
    /// </summary>
    protected System.Drawing.Point CalculateBilletFloatingPosition(Point billetCoords, Point left, Point right,
    Rectangle billetrect, Rectangle clientRect, DrawingBilletPosition billetPosition,
    double alfa, out PointF out_intersectionPoint)
    {
        PointF clientRectLeftTop = new PointF(clientRect.Left + billetrect.Width, 0);
        PointF clientRectLeftBottom = new PointF(clientRect.Left + billetrect.Width, clientRect.Height);
        PointF clientRectTopLeft = new PointF(0, billetrect.Width);
        PointF clientRectTopRight = new PointF(clientRect.Width, billetrect.Width);
        PointF clientRectBottomLeft = new PointF(0, clientRect.Height - billetrect.Width);
        PointF clientRectBottomRight = new PointF(clientRect.Width, clientRect.Height - billetrect.Width);
        PointF clientRectRightTop = new PointF(clientRect.Width - billetrect.Width, 0);
        PointF clientRectRightBottom = new PointF(clientRect.Width - billetrect.Width, clientRect.Height);
        PointF intersectionPoint;
        out_intersectionPoint = new PointF();

        // Puts the billet's right edge and bottom at the crossing.
        if (ChartMath.FindLinesIntersection(clientRectLeftTop, clientRectLeftBottom, left, right, out intersectionPoint) && billetPosition == DrawingBilletPosition.FloatingLeft && billetrect.Left <= clientRect.Left)
        {
            out_intersectionPoint = intersectionPoint;
            billetCoords = Point.Round(intersectionPoint);
            billetCoords.X -= billetrect.Width;
            billetCoords.Y = (int)intersectionPoint.Y - billetrect.Height;
        }
        // Puts the billet's left edge at the crossing and its bottom on it.
        if (ChartMath.FindLinesIntersection(clientRectRightTop, clientRectRightBottom, left, right, out intersectionPoint) && billetPosition == DrawingBilletPosition.FloatingRight && billetrect.Right >= clientRect.Right)
        {
            out_intersectionPoint = intersectionPoint;
            billetCoords = Point.Round(intersectionPoint);
            billetCoords.Y -= billetrect.Height;
        }
        // This test reads billetCoords.Y, which an earlier match may already have changed.
        if (ChartMath.FindLinesIntersection(clientRectTopLeft, clientRectTopRight, left, right, out intersectionPoint) && billetCoords.Y - billetrect.Height <= clientRect.Top)
        {
            out_intersectionPoint = intersectionPoint;
            billetCoords = Point.Round(intersectionPoint);
            billetCoords.Y -= billetrect.Height;
            if (billetPosition == DrawingBilletPosition.FloatingLeft)
            {
                billetCoords.X -= billetrect.Width;
            }
        }
        if (ChartMath.FindLinesIntersection(clientRectBottomLeft, clientRectBottomRight, left, right, out intersectionPoint) && billetCoords.Y + billetrect.Height >= clientRect.Bottom)
        {
            out_intersectionPoint = intersectionPoint;
            billetCoords = Point.Round(intersectionPoint);
            billetCoords.Y -= billetrect.Height;
            if (billetPosition == DrawingBilletPosition.FloatingLeft)
            {
                billetCoords.X -= billetrect.Width;
            }
        }

        // Undoes the client-top shift the caller applied to the line points.
        if (out_intersectionPoint != (PointF)Point.Empty)
        {
            billetCoords.Y += clientRect.Y;
        }

        return billetCoords;
    }

    /// <summary>
    /// Draws the level lines and billets, then the base tool's own drawing.
    /// </summary>
    public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        DisplayStyle1(gr, ww, false);
        base.Draw(gr, ww, param);
    }

    /// <summary>
    /// Highlighted levels are drawn only when selection is allowed, but the anchor points are
    /// always drawn.
    /// </summary>
    protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
    {
        if (AllowSelection())
        {
            DisplayStyle1(gr, ww, true);
        }
        DrawAllPoints(gr, ww);
    }

    /// <summary>
    /// Draws the base line with the configured ray, plus a first-to-third anchor line without a
    /// ray, but skips both for a Fibonacci cache tool whose TrendLineShowed is false.
    /// </summary>
    protected override void DrawGeneralLines(Graphics gr, ChartWindow ww)
    {
        //Рисуем трендлинию только при создании инструмента.
        BaseFibonacciDataCacheTool dc = dataCacheTool as BaseFibonacciDataCacheTool;
        if (dc != null && !dc.TrendLineShowed)
        {
            return;
        }
        DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[1][0], screenPoints[1][1], dataCacheTool.RayType);
        DrawGeneralLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], screenPoints[2][0], screenPoints[2][1], DrawingRayType.NoRay);
    }

    /// <summary>
    /// Hit-tests each billet rectangle rotated by the stored angle about its stored anchor, both
    /// taken from the last draw.
    /// </summary>
    public override bool BilletIsSelectCheck(int x, int y)
    {
        for (int i = 0; i < billetRects.Count(); i++)
        {
            if (HitTestRotatedRectangle(billetRects[i], (int)billetAngle, new Point(x, y), billetCoords[i]))
            {
                return true;
            }
        }
        return false;
    }
}
