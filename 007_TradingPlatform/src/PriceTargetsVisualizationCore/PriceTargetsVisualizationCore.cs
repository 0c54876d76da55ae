/*
 * Holds the geometry of one price-target zone as screen rectangles and an optional arrow.
 * UpdateArea must be called first: it builds the target rectangle from two points and clears the
 * cross rectangle and arrow. UpdateCross and UpdateArrow can then add the extension, and
 * UpdateCross reuses the target rectangle's Y and Height. LimitationsReached reports whether a
 * cross rectangle has been set since the last UpdateArea.
 */
using System;
using System.Drawing;

namespace PriceTargetsVisualizationCore
{
    internal class PriceTargetsArea
    {
        private Rectangle targetRectangle;
        private Rectangle crossRectangle;
        private Arrow arrow;

        internal Rectangle TargetRectangle { get => targetRectangle; private set => targetRectangle = value; }
        internal Rectangle CrossRectangle { get => crossRectangle; private set => crossRectangle = value; }
        internal Arrow Arrow { get => arrow; private set => arrow = value; }

        public bool LimitationsReached()
        {
            // UpdateArea resets CrossRectangle to the all-zero default, so this turns true once
            // UpdateCross has produced a non-zero rectangle.
            return CrossRectangle != default;
        }

        internal void UpdateArea(PointF start, PointF end)
        {
            var width = Math.Abs(start.X - end.X);
            var height = Math.Abs(start.Y - end.Y);
            // The rectangle is anchored at start, and its size is the absolute difference of the
            // two points. For example, start (10,50) and end (40,20) give a rectangle at (10,50)
            // of size 30x30.
            TargetRectangle = new Rectangle((int)start.X, (int)start.Y, (int)width, (int)height);
            CrossRectangle = default;
            Arrow = default;
        }

        internal void UpdateCross(int crossPointX, int lineXEnd)
        {
            int width = Math.Abs(lineXEnd - crossPointX);
            // The cross strip spans the same vertical band as the target rectangle. For example,
            // crossPointX 120 and lineXEnd 90 give X 120 with width 30.
            CrossRectangle = new Rectangle(crossPointX, TargetRectangle.Y, width, TargetRectangle.Height);
        }

        internal void UpdateArrow(PointF arrowStart, PointF arrowEnd)
        {
            Arrow = new Arrow(arrowStart, arrowEnd);
        }
    }

    internal struct Arrow
    {
        public Arrow(PointF start, PointF end)
        {
            Start = start;
            End = end;
        }

        public PointF Start { get; private set; }

        public PointF End { get; private set; }
    }
}
