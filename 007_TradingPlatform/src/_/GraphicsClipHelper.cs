/*
 * Draws lines, polygons and closed curves after cutting their points to a visible rectangle or
 * squeezing the points into it. Point lists go through ClipPolyline, which cuts the shape against
 * the four rectangle borders one after another before the Graphics call, while the Clamped methods
 * move stray points onto the border instead. A single line goes through ClipLine, which uses
 * segment intersections rather than infinite lines. Each public method returns without drawing
 * when the input is too short or clipping leaves nothing. The PointF overloads truncate to integer
 * points first.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

// ReSharper disable All

namespace 난
{
    // Drawing helpers that clip or clamp shapes to a visible rectangle
    internal static class GraphicsClipHelper
    {
        /// <summary>
        /// Margins by which the methods first grow the visible rectangle. The rect parameter is a
        /// struct copy, so the caller's value is unchanged. For (0,0,100,50), Inflate(10,10) gives
        /// (-10,-10,120,70), so cut edges fall 10 pixels outside the visible area rather than on
        /// its edge.
        /// </summary>
        private const int SmallClipMargin = 10;
        /// <summary>
        /// Used by FillPolygonClipped and by the closed curve methods.
        /// </summary>
        private const int LargeClipMargin = 50;

        /// <summary>
        /// The rectangle is not inflated here, so the line is cut at the exact visible edge. When
        /// both ends are still outside after ClipLine, nothing is drawn.
        /// </summary>
        public static void DrawLineClipped(this Graphics graphics, Pen pen, Point start, Point end, Rectangle visibleRect)
        {
            ClipLine(visibleRect, ref start, ref end);
            
            if (!RectangleExtensions.ContainsPoint(visibleRect, start) && !RectangleExtensions.ContainsPoint(visibleRect, end))
            {
                return;
            }
            
            graphics.DrawLine(pen, start, end);
        }

        public static void DrawLinesClipped(this Graphics graphics, Pen pen, Point[] points, Rectangle visibleRect)
        {
            // DrawLines needs at least two points.
            if (points.Length < 2)
            {
                return;
            }

            visibleRect.Inflate(SmallClipMargin, SmallClipMargin);
            
            // Passed as open, so no closing edge from the last point back to the first is added or
            // cut.
            ClipPolyline(ref points, visibleRect, false);
            
            if (points.Length == 0)
            {
                return;
            }

            graphics.DrawLines(pen, points);
        }

        public static void DrawLinesClipped(this Graphics graphics, Pen pen, PointF[] sourcePoints, Rectangle visibleRect)
        {
	        // Casting truncates toward zero, so 3.9 becomes 3 and -0.7 becomes 0.
	        var points = sourcePoints.Select(p => new Point((int)p.X, (int)p.Y)).ToArray();
	        DrawLinesClipped(graphics, pen, points, visibleRect);
        }

        /// <summary>
        /// Clamping keeps the point count and order but changes the caller's array in place. A
        /// polygon edge lying wholly outside is flattened onto the border instead of being removed.
        /// </summary>
        public static void DrawPolygonClamped(this Graphics graphics, Pen pen, Point[] points, Rectangle visibleRect)
        {
            // Polygons with fewer than three points are skipped here, as in the clipped variants.
            if (points.Length < 3)
            {
                return;
            }

            visibleRect.Inflate(SmallClipMargin, SmallClipMargin);
            
            ClampPoints(points, visibleRect);
            
            graphics.DrawPolygon(pen, points);
        }

        public static void FillPolygonClamped(this Graphics graphics, Brush brush, Point[] points, Rectangle visibleRect)
        {
            if (points.Length < 3)
            {
                return;
            }

            visibleRect.Inflate(SmallClipMargin, SmallClipMargin);
            
            ClampPoints(points, visibleRect);
            
            graphics.FillPolygon(brush, points);
        }

        public static void DrawPolygonClipped(this Graphics graphics, Pen pen, Point[] points, Rectangle visibleRect)
        {
            if (points.Length < 3)
            {
                return;
            }

            visibleRect.Inflate(SmallClipMargin, SmallClipMargin);
            
            ClipPolyline(ref points, visibleRect, true);
            
            if (points.Length == 0)
            {
                return;
            }

            graphics.DrawPolygon(pen, points);
        }

        public static void FillPolygonClipped(this Graphics graphics, Brush brush, Point[] points, Rectangle visibleRect)
        {
            if (points.Length < 3)
            {
                return;
            }

            visibleRect.Inflate(LargeClipMargin, LargeClipMargin);
            
            // Uses the default closed = true, so the edge from the last point back to the first is
            // cut too.
            ClipPolyline(ref points, visibleRect);
            
            if (points.Length == 0)
            {
                return;
            }

            graphics.FillPolygon(brush, points);
        }

        public static void DrawClosedCurveClipped(this Graphics graphics, Pen pen, Point[] points, Rectangle visibleRect)
        {
            if (points.Length < 3)
            {
                return;
            }
            
            visibleRect.Inflate(LargeClipMargin, LargeClipMargin);            
            ClipPolyline(ref points, visibleRect, true);
            
            if (points.Length == 0)
            {
                return;
            }

            // Every point left after clipping, including the crossings created on the inflated
            // border, becomes a point the curve passes through.
            graphics.DrawClosedCurve(pen, points);
        }

        public static void FillClosedCurveClipped(this Graphics graphics, Brush brush, Point[] points, Rectangle visibleRect)
        {
            if (points.Length < 3)
            {
                return;
            }
            
            visibleRect.Inflate(LargeClipMargin, LargeClipMargin);
            ClipPolyline(ref points, visibleRect, true);
            
            if (points.Length == 0)
            {
                return;
            }

            graphics.FillClosedCurve(brush, points);
        }

        public static void DrawClosedCurveClipped(this Graphics graphics, Pen pen, PointF[] sourcePoints, Rectangle visibleRect)
        {
	        var points = sourcePoints.Select(p => new Point((int)p.X, (int)p.Y)).ToArray();
	        DrawClosedCurveClipped(graphics, pen, points, visibleRect);
        }

        public static void FillClosedCurveClipped(this Graphics graphics, Brush brush, PointF[] sourcePoints, Rectangle visibleRect)
        {
	        var points = sourcePoints.Select(p => new Point((int)p.X, (int)p.Y)).ToArray();
            FillClosedCurveClipped(graphics, brush, points, visibleRect);
        }
        
        // finds the intersection point of two segments, or null if they don't intersect
        public static Point? GetSegmentIntersection(LineSegment first, LineSegment second)
        {
            Point p1 = first.Point1;
            Point p2 = first.Point2;
            Point p3 = second.Point1;
            Point p4 = second.Point2;

            // Shared endpoints are returned directly, before any cross product is taken.
            if (p1 == p3 || p1 == p4)
            {
                return p1;
            }

            if (p2 == p3 || p2 == p4)
            {
                return p2;
            }
            
            Vector2D v0 = new Vector2D(p2.X - p1.X, p2.Y - p1.Y);
            Vector2D v1 = new Vector2D(p3.X - p1.X, p3.Y - p1.Y);
            Vector2D v2 = new Vector2D(p4.X - p1.X, p4.Y - p1.Y);

            Vector2D e1 = new Vector2D(p4.X - p3.X, p4.Y - p3.Y);
            Vector2D e2 = new Vector2D(p1.X - p3.X, p1.Y - p3.Y);
            Vector2D e3 = new Vector2D(p2.X - p3.X, p2.Y - p3.Y);

            // crossA1 and crossA2 tell on which side of the first segment's line each end of the
            // second lies. Same signs mean both ends are on one side, so the segments cannot
            // cross. The B pair repeats the test with the segments swapped.
            double crossA1 = Vector2D.Cross(v0, v1);
            double crossA2 = Vector2D.Cross(v0, v2);

            // HaveSameSign counts zero as positive, so an end lying exactly on the line passes
            // only when the other end is strictly on the negative side.
            if (HaveSameSign(crossA1, crossA2))
            {
                return null;
            }

            double crossB1 = Vector2D.Cross(e1, e2);
            double crossB2 = Vector2D.Cross(e1, e3);

            if (HaveSameSign(crossB1, crossB2))
            {
                return null;
            }

            // k is the fraction along the second segment. Example: first (0,0)-(10,0), second
            // (5,-5)-(5,5): crossA1 = -50 and crossA2 = 50, so k = 50/100 = 0.5 and the result is
            // (5,0).
            double k = Math.Abs(crossA1) / Math.Abs(crossA2 - crossA1);

            return new Point
            {
                X = (int)(second.Point1.X + (second.Point2.X - second.Point1.X) * k),
                Y = (int)(second.Point1.Y + (second.Point2.Y - second.Point1.Y) * k)
            };
        }

        /// <summary>
        /// Cuts against the borders in the order left, top, right, bottom, and each pass's output
        /// feeds the next. For each edge, both ends inside keeps both ends. Inside-to-outside keeps
        /// the start plus the border crossing, and outside-to-inside keeps the crossing plus the
        /// end. An edge with both ends outside is dropped. Because both ends are added, a vertex
        /// shared by two kept edges appears twice. The array is replaced through ref.
        /// </summary>
        private static void ClipPolyline(ref Point[] points, Rectangle rect, bool closed = true)
        {
            if (points.Length == 0)
            {
                return;
            }

            // checking intersections, using borders of the rect as checking lines
            ClipBorders lines = new ClipBorders();

            Point bottomLeft = new Point(rect.X, rect.Bottom);
            Point topLeft = rect.Location;
            Point topRight = new Point(rect.Right, rect.Y);
            Point bottomRight = new Point(rect.Right, rect.Bottom);
            
            lines.left = new LineSegment(bottomLeft, topLeft);
            lines.top = new LineSegment(topLeft, topRight);
            lines.right = new LineSegment(topRight, bottomRight);
            lines.bottom = new LineSegment(bottomLeft, bottomRight);

            // lineEquations and comparators must stay in the same order, because index i pairs
            // each border with its inside test.
            List<LineSegment> lineEquations = new List<LineSegment> { lines.left, lines.top, lines.right, lines.bottom };

            List<Func<Point, bool>> comparators = new List<Func<Point, bool>>
            {
                lines.isInsideLeft, lines.isInsideTop, lines.isInsideRight, lines.isInsideBottom,
            };

            List<Point> borderProcessedPoints = new List<Point>();

            var polygonPoints = new List<Point>(points);

            // cut the polygon by each border of the rect in turn
            for (int i = 0; i < lineEquations.Count; i++)
            {
                LineSegment line = lineEquations[i];

                // The segments are rebuilt from the previous pass's output. With closed set, each
                // pass again adds the edge back to the first point.
                foreach (LineSegment polygonLine in ToSegments(polygonPoints.ToArray(), closed))
                {
                    Func<Point, bool> borderChecker = comparators[i];

                    if (borderChecker(polygonLine.Point1) && borderChecker(polygonLine.Point2))
                    {
                        borderProcessedPoints.Add(polygonLine.Point1);
                        borderProcessedPoints.Add(polygonLine.Point2);
                        continue;
                    }

                    if (borderChecker(polygonLine.Point1) && !borderChecker(polygonLine.Point2))
                    {
                        // The crossing is taken with the border's full line, not the segment.
                        // Example: rect (0,0,10,10) with edge (5,5)-(15,5) at the right border
                        // gives (10,5), so the pass keeps (5,5) and (10,5).
                        Point? intersection = GetLineIntersection(polygonLine, line);

                        if (intersection.HasValue)
                        {
                            borderProcessedPoints.Add(polygonLine.Point1);
                            borderProcessedPoints.Add(intersection.Value);
                        }

                        continue;
                    }

                    if (!borderChecker(polygonLine.Point1) && borderChecker(polygonLine.Point2))
                    {
                        Point? intersection = GetLineIntersection(polygonLine, line);

                        if (intersection.HasValue)
                        {
                            borderProcessedPoints.Add(intersection.Value);
                            borderProcessedPoints.Add(polygonLine.Point2);
                        }
                    }
                }
                
                polygonPoints = new List<Point>(borderProcessedPoints);
                borderProcessedPoints.Clear();

                // Once a pass keeps nothing, the later borders are skipped and an empty array is
                // returned.
                if (polygonPoints.Count == 0)
                {
                    break;
                }
            }
            
            points = polygonPoints.ToArray();
        }
        
        /// <summary>
        /// Closed lists get one extra segment from the last point to the first. It indexes
        /// points[0], so points must be non-empty, which ClipPolyline ensures before each call.
        /// </summary>
        private static List<LineSegment> ToSegments(Point[] points, bool closed)
        {
            List<LineSegment> r = new List<LineSegment>();

            for (int i = 1; i < points.Length; i++)
            {
                r.Add(new LineSegment(points[i - 1], points[i]));
            }

            if (closed)
            {
                r.Add(new LineSegment(points[points.Length - 1], points[0]));
            }

            return r;
        }

        // moves the points that are outside the rect onto its nearest border
        private static void ClampPoints(Point[] points, Rectangle rect)
        {
            // The checks run in order, so a point both left of and above the rect ends at the
            // top-left corner. Example: (-30,5) in rect (-10,-10,120,70) becomes (-10,5).
            for (int i = 0; i < points.Length; ++i)
            {
                if (points[i].X < rect.X)
                {
                    points[i].X = rect.X;
                }
                
                if (points[i].Y < rect.Y)
                {
                    points[i].Y = rect.Y;
                }
                
                if (points[i].X > rect.Right)
                {
                    points[i].X = rect.Right;
                }

                if (points[i].Y > rect.Bottom)
                {
                    points[i].Y = rect.Bottom;
                }
            }
        }

        // constraint line into the rect
        private static void ClipLine(Rectangle rect, ref Point start, ref Point end)
        {
            // A line fully inside, edges included, is left alone.
            if (RectangleExtensions.ContainsPoint(rect, start) && RectangleExtensions.ContainsPoint(rect, end))
            {
                return;
            }

            //  bottom left corner
            Point lt = new Point(rect.X, rect.Bottom);

            //  top left corner
            Point tl = rect.Location;

            //  top right corner
            Point tr = new Point(rect.Right, rect.Y);

            //  bottom right corner 
            Point rb = new Point(rect.Right, rect.Bottom);

            // Borders in the order left, top, right, bottom. ReplaceWithFirstIntersection takes
            // the first hit in this order.
            List<LineSegment> lines = new List<LineSegment>
            {
                new LineSegment(lt, tl),
                new LineSegment(tl, tr),
                new LineSegment(tr, rb),
                new LineSegment(lt, rb)
            };

            // single-point situations
            if (RectangleExtensions.ContainsPoint(rect, start) && !RectangleExtensions.ContainsPoint(rect, end))
            {
                // The segment runs from the inside end outward, and only the outside end is
                // replaced with its border crossing. If no border is hit, that end stays as it is.
                var line = new LineSegment(start, end);

                ReplaceWithFirstIntersection(lines, line, ref end);

                return;
            }

            if (RectangleExtensions.ContainsPoint(rect, end) && !RectangleExtensions.ContainsPoint(rect, start))
            {
                var line = new LineSegment(end, start);

                ReplaceWithFirstIntersection(lines, line, ref start);

                return;
            }

            var origLine = new LineSegment(start, end);

            List<Point> intersections = new List<Point>();

            foreach (LineSegment line in lines)
            {
                var intersect = GetSegmentIntersection(origLine, line);

                if (intersect != null)
                {
                    intersections.Add(intersect.Value);
                }
            }

            // Only exactly two border hits replace the ends. Any other count leaves them
            // unchanged, so DrawLineClipped then skips the line because both ends are outside.
            if (intersections.Count == 2)
            {
                // start takes the hit on the border that comes first in list order, which can
                // reverse the line's direction.
                start = intersections[0];
                end = intersections[1];
            }
        }

        private static void ReplaceWithFirstIntersection(List<LineSegment> borders, LineSegment line, ref Point point)
        {
            foreach (LineSegment l in borders)
            {
                var inters = GetSegmentIntersection(line, l);

                if (inters != null)
                {
                    point = inters.Value;
                    return;
                }
            }
        }

        private static Point? GetLineIntersection(LineSegment first, LineSegment second)
        {
            // The coordinates are widened to long so the products below are taken in 64-bit
            // arithmetic.
            var x1 = (long)first.Point1.X;
            var x2 = (long)first.Point2.X;
            var x3 = (long)second.Point1.X;
            var x4 = (long)second.Point2.X;
            var y1 = (long)first.Point1.Y;
            var y2 = (long)first.Point2.Y;
            var y3 = (long)second.Point1.Y;
            var y4 = (long)second.Point2.Y;

            // Determinant form of where the two infinite lines cross, with integer division
            // truncating toward zero. Example: (5,5)-(15,5) with (10,0)-(10,10) gives xNumer 1000,
            // yNumer 500 and denominator 100, which is (10,5).
            long xNumer = (x1 * y2 - y1 * x2) * (x3 - x4) - (x1 - x2) * (x3 * y4 - y3 * x4);
            long yNumer = (x1 * y2 - y1 * x2) * (y3 - y4) - (y1 - y2) * (x3 * y4 - y3 * x4);
            
            long denominator = (x1 - x2) * (y3 - y4) - (y1 - y2) * (x3 - x4);
            
            // A zero denominator means the lines are parallel or coincide.
            if (denominator == 0)
            {
                return null;
            }

            long xOut = xNumer / denominator;
            long yOut = yNumer / denominator;

            return new Point((int)xOut, (int)yOut);
        }
        
        /// <summary>
        /// true if both arguments are positive or both are negative 
        /// </summary>
        private static bool HaveSameSign(double first, double second)
        {
            // Zero counts as positive, so (0, 5) has the same sign and (0, -5) does not.
            return first >= 0 == second >= 0;
        }

        // borders of the clipping rect and the checks for the inner side of each border
        private struct ClipBorders
        {
            public LineSegment left;
            public LineSegment top;
            public LineSegment right;
            public LineSegment bottom;

            //  Check that the point lies on the inner side of the left line.
            public bool isInsideLeft(Point p) 
            {
                // Each test reads one coordinate of the border's Point1 as set in ClipPolyline.
                // The comparisons are inclusive, so a point on a border counts as inside.
                return p.X >= left.Point1.X;
            }

            //  Check that the point lies on the inner side of the top line.
            public bool isInsideTop(Point p) 
            {
                return p.Y >= top.Point1.Y;
            }

            //  Check that the point lies on the inner side of the right line.
            public bool isInsideRight(Point p)
            {
                return p.X <= right.Point1.X;
            }

            //  Check that the point lies on the inner side of the bottom line.
            public bool isInsideBottom(Point p)
            {
                return p.Y <= bottom.Point1.Y;
            }
        }
    }
}
