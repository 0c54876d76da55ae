/*
 * Draws a comment as a text box centred on point 1 with a connector line to an anchor at point 0.
 * A click inside the text's selected area counts as grabbing point 1, and no handle marker is
 * drawn at point 1. Point moves are ignored while the calculation state is FirstReady. Draw lays
 * out the text area first, then picks which side of the box the connector meets, and paints the
 * text last.
 */
using System;
using System.Drawing;
using Strings = TradingPlatform.PresentationLayer.Plugins.Strings;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class CommentToolView : TextToolView
    {
        CommentDataCacheTool toolTyped;
        public override string Title => Strings.Comment;

        struct LineSegment
        {
            public PointF Start { get; set; }
            public PointF End { get; set; }
        }
        public CommentToolView(DataCacheTool dataCacheTool): base(dataCacheTool)
        {
            // The as-cast leaves this null when the data object is not a CommentDataCacheTool;
            // Draw reads its pen.
            toolTyped = dataCacheTool as CommentDataCacheTool;
            Options.TextAreaRadius = 2;
        }
        protected override int FindSelectedPoint(int x, int y)
        {
            // Treating the whole selected area as point 1 lets the box be dragged by its body.
            if (SelectedArea.Contains(x, y))
                return 1;
            else
                return base.FindSelectedPoint(x, y);
        }
        protected override void DrawPoint(Graphics gr, ChartWindow ww, int x, int y, bool highlight)
        {
            // Point 1 lies under the text box, so no marker is drawn at its position.
            if (x == screenPoints[1][0] && y == screenPoints[1][1])
                return;
            else             
              base.DrawPoint(gr, ww, x, y, highlight);
        }
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            DrawPointerLine(gr);

            // Centres the text area on point 1: a 60x20 text at (100, 50) gets its corner at (70,
            // 40).
            float xTextArea = screenPoints[1][0] - TextSize.Width / 2f;
            float yTextArea = screenPoints[1][1] - TextSize.Height / 2f;
            SetTextAreas(xTextArea, yTextArea);

            // No connector is drawn when the anchor sits inside the box.
            if (!TextArea.Contains(screenPoints[0][0], screenPoints[0][1]))
            {
                PointF left = new PointF(TextArea.X, TextArea.Y + TextArea.Height / 2f);
                PointF top = new PointF(TextArea.X + TextArea.Width / 2f, TextArea.Y);
                PointF right = new PointF(TextArea.Right, TextArea.Y + TextArea.Height / 2f);
                PointF bottom = new PointF(TextArea.X + TextArea.Width / 2f, TextArea.Bottom);
                float dX = screenPoints[1][0] - screenPoints[0][0];
                // This is the angle in degrees from the anchor to the text centre, with screen Y
                // pointing down. A centre 10 right of and 100 below the anchor gives about 84, so
                // the line meets the top edge. From -45 to 45 the text is to the right and the
                // left edge is used; from -135 to -45 it is above and the bottom edge is used; the
                // rest use the right edge.
                double angle = Math.Atan2(screenPoints[1][1] - screenPoints[0][1], dX) * 180 / Math.PI;
                if (angle > -45 && angle <= 45)
                    ToolView.DrawLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], left.X, left.Y, DrawingRayType.NoRay, toolTyped.Pen);
                else if(angle > 45 && angle <= 135)
                    ToolView.DrawLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], top.X, top.Y, DrawingRayType.NoRay, toolTyped.Pen);
                else if (angle > -135 && angle <= -45)
                    ToolView.DrawLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], bottom.X, bottom.Y, DrawingRayType.NoRay, toolTyped.Pen);
                else
                    ToolView.DrawLineWithRay(gr, ww, screenPoints[0][0], screenPoints[0][1], right.X, right.Y, DrawingRayType.NoRay, toolTyped.Pen);
            }

            if (selectionState == SelectionState.Selected || calculationState == CalculationState.FirstReady)
                DrawAllPoints(gr, ww);

            // The text area is drawn last, so it covers the end of the connector.
            DrawTextArea(gr, TextArea, SelectedArea);
        }
        protected override void MoveScreenPoints(ChartWindow ww, int pointNo, double newX, double newY, ChartCashItemSeries cashItemSeries = null, bool callFireUpdate = true, bool callUpdateAdditionalPoints = true)
        {
            // Point moves are ignored while the calculation state is FirstReady.
            if (calculationState == CalculationState.FirstReady)
                return;
            base.MoveScreenPoints(ww, pointNo, newX, newY, cashItemSeries, callFireUpdate, callUpdateAdditionalPoints);
        }
    }
}
