// Chart centre: the comment's pointer halo, absent from CommentToolView.cs: while the comment is hovered or
// selected, the halo pen runs under its pointer line (anchor to the nearest side of the text box), as the other tools'
// lines are highlighted.
using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class CommentToolView
    {
        private void DrawPointerLine(Graphics gr)
        {
            if (this.dataCacheTool?.PenHalo == null || this.screenPoints == null || this.screenPoints.Length < 2)
                return;
            if (this.selectionState == SelectionState.None || this.TextArea.IsEmpty)
                return;

            var anchor = new PointF(this.screenPoints[0][0], this.screenPoints[0][1]);
            if (this.TextArea.Contains(anchor))
                return;

            var box = this.TextArea;
            var sides = new[]
            {
                new LineSegment { Start = anchor, End = new PointF(box.X, box.Y + box.Height / 2f) },
                new LineSegment { Start = anchor, End = new PointF(box.X + box.Width / 2f, box.Y) },
                new LineSegment { Start = anchor, End = new PointF(box.X + box.Width / 2f, box.Bottom) },
                new LineSegment { Start = anchor, End = new PointF(box.Right, box.Y + box.Height / 2f) },
            };

            // the same side as the pointer: by the angle from the anchor to the box's centre (screen y grows downward)
            double angle = Math.Atan2(this.screenPoints[1][1] - this.screenPoints[0][1], this.screenPoints[1][0] - this.screenPoints[0][0]) * 180 / Math.PI;
            var side = angle > -45 && angle <= 45 ? sides[0]
                : angle > 45 && angle <= 135 ? sides[1]
                : angle > -135 && angle <= -45 ? sides[2]
                : sides[3];

            gr.DrawLine(this.dataCacheTool.PenHalo, side.Start, side.End);
        }
    }
}
