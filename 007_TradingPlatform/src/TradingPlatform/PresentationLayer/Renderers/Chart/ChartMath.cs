using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.PresentationLayer.Serialization;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// This class contains various mathematical methods used in chart renderers.
    /// All methods are static.
    /// </summary>
    public class ChartMath
    {
        /// <summary>
        /// Calculates the distance from a point to a line
        /// </summary>
        /// <param name="p1">First coordinates of the line</param>
        /// <param name="p2">Second coordinates of the line</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        /// <returns>The distance from a point to a line</returns>
        public static double CalcDistanceFromPointToLine(int[] p1, int[] p2, int x, int y)
        {
            // A and B are the normal of the line through p1 and p2, so dividing by their length
            // gives the perpendicular distance. If p1 equals p2 this divides zero by zero and
            // returns NaN.
            double A = p2[1] - p1[1];
            double B = -(p2[0] - p1[0]);
            return Math.Abs(A * (x - p1[0]) + B * (y - p1[1])) / Math.Sqrt(A * A + B * B);
        }


        /// <summary>
        /// Calculates the distance from a point to a line
        /// </summary>
        /// <param name="p1">First coordinates of the line</param>
        /// <param name="p2">Second coordinates of the line</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        /// <returns>The distance from a point to a line</returns>
        public static double CalcDistanceFromPointToLine(Point p1, Point p2, int x, int y)
        {
            double A = p2.Y - p1.Y;
            double B = -(p2.X - p1.X);
            return Math.Abs(A * (x - p1.X) + B * (y - p1.Y)) / Math.Sqrt(A * A + B * B);
        }

        /// <summary>
        /// Calculates the squared distance from a point to a line
        /// </summary>
        /// <param name="p1">First coordinates of the line</param>
        /// <param name="p2">Second coordinates of the line</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        /// <returns>The distance from a point to a line</returns>
        public static double CalcDistanceSqrFromPointToLine(int[] p1, int[] p2, int x, int y)
        {
            double A = p2[1] - p1[1];
            double B = -(p2[0] - p1[0]);

            var num = A * (x - p1[0]) + B * (y - p1[1]);
            // The squared forms skip the square root for cheaper comparisons. Equal end points
            // still give NaN.
            return num * num / Math.Abs(A * A + B * B);
        }

        /// <summary>
        /// Calculates the squared distance from a point to a line
        /// </summary>
        /// <param name="p1">First coordinates of the line</param>
        /// <param name="p2">Second coordinates of the line</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        /// <returns>The distance from a point to a line</returns>
        public static double CalcDistanceSqrFromPointToLine(Point p1, Point p2, int x, int y)
        {
            double A = p2.Y - p1.Y;
            double B = -(p2.X - p1.X);

            var num = A * (x - p1.X) + B * (y - p1.Y);
            return num * num / Math.Abs(A * A + B * B);
        }

        /// <summary>
        /// Calculates the squared distance from a point to a line
        /// </summary>
        /// <param name="p1">First coordinates of the line</param>
        /// <param name="p2">Second coordinates of the line</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        /// <returns>The distance from a point to a line</returns>
        public static double CalcDistanceSqrFromPointToLine(PointF p1, PointF p2, int x, int y)
        {
            double A = p2.Y - p1.Y;
            double B = -(p2.X - p1.X);

            var num = A * (x - p1.X) + B * (y - p1.Y);
            return num * num / Math.Abs(A * A + B * B);
        }

        /// <summary>
        /// Calculates the distance from point to segment
        /// </summary>
        /// <param name="p0">1st end of the segment</param>
        /// <param name="p1">2nd end of the segment</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        public static double CalcDistanceFromPointToSection(int[] p0, int[] p1, int x, int y)
        {
            double a = x - p0[0];
            double b = y - p0[1];
            // c is the projection of the point onto the segment direction, scaled by the squared
            // length. c <= 0 means the point lies before p0, so p0 is nearest.
            double c = (p1[0] - p0[0]) * a + (p1[1] - p0[1]) * b;

            if (c <= 0)
                return Math.Sqrt(a * a + b * b);

            // When c reaches the squared segment length the projection lies beyond p1, so p1 is
            // the nearest point. Otherwise the perpendicular distance to the line applies.
            if ((p1[0] - p0[0]) * (double)(p1[0] - p0[0]) + (p1[1] - p0[1]) * (double)(p1[1] - p0[1]) <= c)
                return Math.Sqrt((x - p1[0]) * (double)(x - p1[0]) + (y - p1[1]) * (double)(y - p1[1]));

            return CalcDistanceFromPointToLine(p0, p1, x, y);
        }

        /// <summary>
        /// Calculates the distance from point to segment
        /// </summary>
        /// <param name="p0">1st end of the segment</param>
        /// <param name="p1">2nd end of the segment</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        public static double CalcDistanceFromPointToSection(Point p0, Point p1, int x, int y)
        {
            double a = x - p0.X;
            double b = y - p0.Y;
            double c = (p1.X - p0.X) * a + (p1.Y - p0.Y) * b;

            if (c <= 0)
                return Math.Sqrt(a * a + b * b);

            if ((p1.X - p0.X) * (double)(p1.X - p0.X) + (p1.Y - p0.Y) * (double)(p1.Y - p0.Y) <= c)
                return Math.Sqrt((x - p1.X) * (double)(x - p1.X) + (y - p1.Y) * (double)(y - p1.Y));

            return CalcDistanceFromPointToLine(p0, p1, x, y);
        }

        /// <summary>
        /// Calculates the squared distance from point to segment
        /// </summary>
        /// <param name="p0">1st end of the segment</param>
        /// <param name="p1">2nd end of the segment</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        public static double CalcDistanceSqrFromPointToSection(int[] p0, int[] p1, int x, int y)
        {
            double a = x - p0[0];
            double b = y - p0[1];
            double c = (p1[0] - p0[0]) * a + (p1[1] - p0[1]) * b;

            if (c <= 0)
                return a * a + b * b;

            if ((p1[0] - p0[0]) * (double)(p1[0] - p0[0]) + (p1[1] - p0[1]) * (double)(p1[1] - p0[1]) <= c)
                return (x - p1[0]) * (double)(x - p1[0]) + (y - p1[1]) * (double)(y - p1[1]);

            return CalcDistanceSqrFromPointToLine(p0, p1, x, y);
        }

        /// <summary>
        /// Calculates the squared distance from point to segment
        /// </summary>
        /// <param name="p0">1st end of the segment</param>
        /// <param name="p1">2nd end of the segment</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        public static double CalcDistanceSqrFromPointToSection(Point p0, Point p1, int x, int y)
        {
            double a = x - p0.X;
            double b = y - p0.Y;
            double c = (p1.X - p0.X) * a + (p1.Y - p0.Y) * b;

            if (c <= 0)
                return a * a + b * b;

            if ((p1.X - p0.X) * (double)(p1.X - p0.X) + (p1.Y - p0.Y) * (double)(p1.Y - p0.Y) <= c)
                return (x - p1.X) * (double)(x - p1.X) + (y - p1.Y) * (double)(y - p1.Y);

            return CalcDistanceSqrFromPointToLine(p0, p1, x, y);
        }


        /// <summary>
        /// Calculates the squared distance from point to segment
        /// </summary>
        /// <param name="p0">1st end of the segment</param>
        /// <param name="p1">2nd end of the segment</param>
        /// <param name="x">The point X coordinate</param>
        /// <param name="y">The point Y coordinate</param>
        public static double CalcDistanceSqrFromPointToSection(PointF p0, PointF p1, int x, int y)
        {
            double a = x - p0.X;
            double b = y - p0.Y;
            double c = (p1.X - p0.X) * a + (p1.Y - p0.Y) * b;

            if (c <= 0)
                return a * a + b * b;

            if ((p1.X - p0.X) * (double)(p1.X - p0.X) + (p1.Y - p0.Y) * (double)(p1.Y - p0.Y) <= c)
                return (x - p1.X) * (double)(x - p1.X) + (y - p1.Y) * (double)(y - p1.Y);

            return CalcDistanceSqrFromPointToLine(p0, p1, x, y);
        }

        /// <summary>
        /// Calculates the distance between 2 points.
        /// </summary>
        /// <param name="p1">The 1st point using Point.</param>
        /// <param name="p2">The 2nd point using Point.</param>
        public static double CalcDistanceFromPointToPoint(Point p1, Point p2)
        {
            double y = p1.Y - p2.Y;
            double x = p1.X - p2.X;
            return Math.Sqrt(y * y + x * x);
        }

        /// <summary>
        /// Calculates the intersections of the given rectangle and line segment.
        /// </summary>
        /// <param name="rect">The rectangle.</param>
        /// <param name="pt1">The first end of the line segment.</param>
        /// <param name="pt2">The second end of the line segment.</param>
        /// <param name="segment_only">
        /// Return only points on the segment.
        /// If false, points on the line are also returned even if they are not on the segment.
        /// </param>
        /// <returns>The intersection points if any (at most two points)</returns>
        public static PointF[] FindEllipseSegmentIntersections(RectangleF rect, PointF pt1, PointF pt2, bool segment_only)
        {
            // A zero-size rectangle or a zero-length segment gives no quadratic to solve, so an
            // empty array is returned.
            if (rect.Width == 0 || rect.Height == 0 || (pt1.X == pt2.X && pt1.Y == pt2.Y))
                return new PointF[0];

            // Make sure the rectangle has non-negative width and height
            if (rect.Width < 0) // flip rectangle
            {
                rect.X = rect.Right;
                rect.Width = -rect.Width;
            }
            if (rect.Height < 0) // flip rectangle in other dimension
            {
                rect.Y = rect.Bottom;
                rect.Height = -rect.Height;
            }

            float cx = rect.Left + rect.Width / 2;
            float cy = rect.Top + rect.Height / 2;

            // Work with the ellipse centered at the origin
            rect.X -= cx;
            rect.Y -= cy;
            pt1.X -= cx;
            pt1.Y -= cy;
            pt2.X -= cx;
            pt2.Y -= cy;

            // a, b, and c are the coefficients of the quadratic equation
            // to be solved.
            float a_rx2 = rect.Width / 2;
            float a_ry2 = rect.Height / 2;
            // Substituting P = pt1 + t(pt2 - pt1) into the ellipse equation gives a·t² + b·t + c =
            // 0. A t between 0 and 1 lies on the segment.
            float a = ((pt2.X - pt1.X) * (pt2.X - pt1.X)) / a_rx2 / a_rx2 +
                ((pt2.Y - pt1.Y) * (pt2.Y - pt1.Y)) / a_ry2 / a_ry2;
            float b = 2 * pt1.X * (pt2.X - pt1.X) / a_rx2 / a_rx2 +
                2 * pt1.Y * (pt2.Y - pt1.Y) / a_ry2 / a_ry2;
            float c = (float)(pt1.X * pt1.X) / a_rx2 / a_rx2 +
                (float)(pt1.Y * pt1.Y) / a_ry2 / a_ry2 - 1;

            // Find the points of intersection
            List<float> tValues = new List<float>();
            float radical = b * b - 4 * a * c;
            // An exact float comparison, so a tangent line usually shows up as two nearly equal
            // roots rather than one.
            if (radical == 0)
            {
                // One solution
                tValues.Add(-b / 2 / a);
            }
            else if (radical > 0)
            {
                // Two solutions
                tValues.Add((float)((-b + Math.Sqrt(radical)) / 2 / a));
                tValues.Add((float)((-b - Math.Sqrt(radical)) / 2 / a));
            }

            // Find the points of intersection
            List<PointF> pts = new List<PointF>();
            foreach (float t in tValues)
            {
                // If the points do not have to lie on the segment
                // or the points lie on the line segment
                if (!segment_only || (t >= 0 && t <= 1))
                {
                    // Calculate the coordinate of the solution
                    float x = pt1.X + (pt2.X - pt1.X) * t + cx;
                    float y = pt1.Y + (pt2.Y - pt1.Y) * t + cy;
                    pts.Add(new PointF(x, y));
                }
            }

            return pts.ToArray();
        }

        /// <summary>
        /// Calculates intersection of line segmentes and lines.
        /// </summary>
        /// <param name="p1">Start of the 1st line segment.</param>
        /// <param name="p2">End of the 1st line segment.</param>
        /// <param name="p3">Start of the 2nd line segment.</param>
        /// <param name="p4">End of the 2nd line segment.</param>
        /// <param name="intersection">The intersection.</param>
        /// <returns>true if intersection lies within both segments.</returns>
        public static bool FindLinesIntersection(PointF p1, PointF p2, PointF p3, PointF p4, out PointF intersection)
        {
            float xD1 = p2.X - p1.X;
            float yD1 = p2.Y - p1.Y;
            float xD2 = p4.X - p3.X;
            float yD2 = p4.Y - p3.Y;
            // cross is zero for parallel lines. Division then gives infinity, or NaN when the
            // lines are collinear, and only infinity is caught below.
            float cross = yD1 * xD2 - xD1 * yD2;
            float t1 = ((p1.X - p3.X) * yD2 + (p3.Y - p1.Y) * xD2) / cross;
            if (float.IsInfinity(t1))
            {
                intersection = new PointF(float.NaN, float.NaN);
                return false;
            }
            float t2 = ((p3.X - p1.X) * yD1 + (p1.Y - p3.Y) * xD1) / -cross;

            // The point is on the infinite lines; the return value says whether it also lies
            // within both segments.
            intersection = new PointF(p1.X + xD1 * t1, p1.Y + yD1 * t1);
            bool result = (t1 >= 0 && t1 <= 1) && (t2 >= 0 && t2 <= 1);
            // The clamped t1 and t2 are never read again, so they have no effect on the result.
            if (t1 < 0) t1 = 0;
            if (t1 > 1) t1 = 1;
            if (t2 < 0)
            {
                t2 = 0;
                return result;
            }
            if (t2 > 1) t2 = 1;
            return result;
        }

        /// <summary>
        /// This method returns the angle of line slope in radians.
        /// 
        ///  90°                 
        /// _|_
        /// 
        ///  180° --|-- 0°    
        ///          |
        ///  270°
        /// 
        /// </summary>
        /// <param name="p1">The point in the middle of the angle.</param>
        /// <param name="p2">The second point.</param>
        /// <returns incline="incl"> The result in angle radians.</returns>
        public static double FindSlopeAngleOfLine(int[] p1, int[] p2)
        {
            double a = p2[0] - p1[0];
            double b = p2[1] - p1[1];
            double incline = 0;

            // Maps atan to the range 0 to 2π by quadrant; coinciding points give 0. Y is in screen
            // units, so a positive b points down on screen.
            if (a > 0 && b >= 0) incline = Math.Atan(b / a);
            if (a > 0 && b < 0) incline = Math.Atan(b / a) + 2 * Math.PI;
            if (a < 0) incline = (Math.Atan(b / a) + Math.PI);
            if (a == 0 && b > 0) incline = (Math.PI / 2);
            if (a == 0 && b < 0) incline = (3 * Math.PI / 2);

            return incline;
        }


        /// <summary>
        /// This method returns the angle of line slope in radians.
        /// 
        ///  90°                 
        /// _|_
        /// 
        ///  180° --|-- 0°    
        ///          |
        ///  270°
        /// 
        /// </summary>
        /// <param name="p1">The point in the middle of the angle.</param>
        /// <param name="p2">The second point.</param>
        /// <returns incline="incl"> The result in angle radians.</returns>
        public static double FindSlopeAngleOfLine(Point p1, Point p2)
        {
            double a = p2.X - p1.X;
            double b = p2.Y - p1.Y;
            double incline = 0;

            if (a > 0 && b >= 0) incline = Math.Atan(b / a);
            if (a > 0 && b < 0) incline = Math.Atan(b / a) + 2 * Math.PI;
            if (a < 0) incline = (Math.Atan(b / a) + Math.PI);
            if (a == 0 && b > 0) incline = (Math.PI / 2);
            if (a == 0 && b < 0) incline = (3 * Math.PI / 2);

            return incline;
        }
    }
}
