/*
 * Immutable pair of endpoints. Order matters, because the clipping code treats Point1 as the start
 * of an edge when deciding what to keep.
 */
using System.Drawing;
// ReSharper disable All

namespace 난
{
    internal readonly struct LineSegment
    {
        private readonly Point point1;
        private readonly Point point2;

        public Point Point1
        {
            get { return point1; }
        }

        public Point Point2
        {
            get { return point2; }
        }

        public LineSegment(Point start, Point end)
        {
            point1 = start;
            point2 = end;
        }
    }
}
