/*
 * Draws a chart line defined by a start point plus an angle in degrees and a pixel length, both
 * held on the AngledLineDataCacheTool, rather than by two stored end points. Draw rebuilds the end
 * point from those two values on every frame. It then draws the line, optionally as a ray, with a
 * dashed arc and horizontal baseline at the start and a label holding the angle. When all points
 * are shown, or while the end handle is dragged, UpdateScreenPoints and ProcessNewPosition go the
 * other way and turn screen positions back into angle and length. HandleMouseDown sets the
 * end-drag flag, ProcessNewPosition reads it and ProcessMoveFinish clears it, so the calls run as
 * down, moves, finish.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;

    public class AngledLineToolView : ToolView
    {
        /// <summary>
        /// Side in pixels of the square that bounds the angle arc. The arc rectangle and the
        /// baseline use 25, half of this, as their offset from the start point.
        /// </summary>
        private const int ArcSize = 50;
        /// <summary>
        /// Screen positions cached by Draw or UpdateScreenPoints and read later by hit testing,
        /// handle drawing and the mouse handlers.
        /// </summary>
        private System.Drawing.Point startPoint;
        private System.Drawing.Point endPoint;
        private const string DegreeSign = "°";
        private AngledLineDataCacheTool angledLineTool;
        /// <summary>
        /// While true, pointer moves change the angle and length instead of going to the base move
        /// handling.
        /// </summary>
        private bool isEndPointDragging;

        public override string Title
        {
            get
            {
                return g.qf.낗냍();
            }
        }

        public AngledLineToolView(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
            this.angledLineTool = (AngledLineDataCacheTool)dataCacheTool;
        }

        public override bool IsSelectCheck(int x, int y, System.Drawing.Rectangle screenRect)
        {
            // Uses the end point cached by the last Draw or UpdateScreenPoints, so the hit test
            // matches the line on screen.
            return IsSelectedLineWithRay(this.startPoint, this.endPoint, this.angledLineTool.CurrentRayType(), screenRect, x, y);
        }

        /// <summary>
        /// Polar to screen offset, with the angle negated because screen Y grows downward. Example:
        /// start (100,100), Angle 30 and Distance 100 give offset (86,-50) after truncation, so the
        /// end is (186,50), up and to the right.
        /// </summary>
        private System.Drawing.Point CalculateEndPoint()
        {
            int x = (int)(this.angledLineTool.Distance * Math.Cos((-this.angledLineTool.Angle * System.Math.PI) / 180.0));
            int y = (int)(this.angledLineTool.Distance * Math.Sin((-this.angledLineTool.Angle * System.Math.PI) / 180.0));
            return new System.Drawing.Point(this.startPoint.X + x, this.startPoint.Y + y);
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Only the first stored point is read here, and the end point is always derived from
            // it.
            this.startPoint = new System.Drawing.Point(base.screenPoints[0][0], base.screenPoints[0][1]);
            this.endPoint = this.CalculateEndPoint();
            this.DrawToolLine(gr, ww, this.startPoint, this.endPoint);
            // When the ends coincide, for example with Distance 0, the arc and label are skipped.
            if (this.startPoint != this.endPoint)
            {
                // GDI+ sweeps clockwise for positive angles, so an upward angle of 30 becomes a
                // sweep of -30.
                this.DrawAngleArc(gr, this.startPoint, this.endPoint, -this.angledLineTool.Angle);
                this.DrawAngleLabel(gr, this.startPoint, this.angledLineTool.Angle.ToString() + g.qf.냡낞());
            }
            base.Draw(gr, ww, param);
        }

        public override void UpdateScreenPoints(ChartWindow ww, ChartCashItemSeries cashItemSeries = null)
        {
            base.UpdateScreenPoints(ww, cashItemSeries);
            // With all points shown, the second stored point drives the tool. Example: start (0,0)
            // and end (30,-40) give Angle 53 and Distance 50.
            if (this.movement.ShowAllPoints)
            {
                this.startPoint = new System.Drawing.Point(base.screenPoints[0][0], base.screenPoints[0][1]);
                this.endPoint = new System.Drawing.Point(base.screenPoints[1][0], base.screenPoints[1][1]);
                this.angledLineTool.Angle = this.CalculateAngle(this.startPoint, this.endPoint);
                double num = this.endPoint.X - this.startPoint.X;
                double num2 = this.endPoint.Y - this.startPoint.Y;
                this.angledLineTool.Distance = (int)Math.Sqrt(Math.Pow(num, 2.0) + Math.Pow(num2, 2.0));
            }
        }

        protected override void DrawAllPoints(Graphics gr, ChartWindow ww)
        {
            // Otherwise the handles drawn are the cached start and the derived end, not the second
            // stored point.
            if (this.movement.ShowAllPoints)
            {
                base.DrawAllPoints(gr, ww);
                return;
            }
            base.DrawPoint(gr, ww, this.startPoint.X, this.startPoint.Y, false);
            base.DrawPoint(gr, ww, this.endPoint.X, this.endPoint.Y, false);
        }

        internal override void HandleMouseDown(ChartMouseNativeEventArgs args)
        {
            base.HandleMouseDown(args);
            // The end handle's hit area is a 6x6 pixel box around the derived end, so a press
            // within 3 pixels of it starts an end drag.
            if (new Rectangle(this.endPoint.X - 3, this.endPoint.Y - 3, 6, 6).Contains(args.Location))
            {
                this.isEndPointDragging = true;
            }
        }

        public override void ProcessNewPosition(ChartWindow window, double x, double y, ChartCashItemSeries cashItemSeries = null)
        {
            if (this.isEndPointDragging)
            {
                // x and y are treated as screen pixels here. The start stays fixed, and the
                // pointer sets the new angle and the truncated length.
                this.angledLineTool.Angle = this.CalculateAngle(this.startPoint, new System.Drawing.PointF((float)x, (float)y));
                double num = x - this.startPoint.X;
                double num2 = y - this.startPoint.Y;
                this.angledLineTool.Distance = (int)Math.Sqrt(Math.Pow(num, 2.0) + Math.Pow(num2, 2.0));
                return;
            }
            base.ProcessNewPosition(window, x, y, cashItemSeries);
        }

        public override void ProcessMoveFinish()
        {
            base.ProcessMoveFinish();
            // Cleared after the base finish, so the next drag starts in normal move mode unless
            // the end handle is pressed again.
            this.isEndPointDragging = false;
        }

        private void DrawToolLine(Graphics gr, ChartWindow window, System.Drawing.Point start, System.Drawing.Point end)
        {
            // When Ray is on, the ray type comes from the tool and extensions use PenRay.
            // Otherwise a plain segment is drawn with Pen.
            if (this.angledLineTool.Ray)
            {
                DrawingRayType rayType = this.angledLineTool.CurrentRayType();
                ToolView.DrawLineWithRay(gr, window, start.X, start.Y, end.X, end.Y, rayType, base.dataCacheTool.Pen, base.dataCacheTool.PenRay, false, null);
                return;
            }
            ToolView.DrawLineWithRay(gr, window, start.X, start.Y, end.X, end.Y, DrawingRayType.NoRay, base.dataCacheTool.Pen, null, false, null);
        }

        /// <summary>
        /// Returns whole degrees from -180 to 179, with positive meaning upward on screen. The
        /// rounded Atan2 result is wrapped into 0..360, and values above 180 work out to value
        /// minus 360, then the sign is flipped. Example: a pointer straight above gives -90, which
        /// wraps to 270, maps to -90 and is returned as 90.
        /// </summary>
        private int CalculateAngle(PointF start, PointF end)
        {
            float num = end.X - start.X;
            int num2 = Convert.ToInt32(Math.Atan2((end.Y - start.Y), num) * 57.29577951308232);
            if (num2 < 0)
            {
                num2 += 360;
            }
            if (num2 > 180)
            {
                int num3 = Math.Abs(180 - num2);
                num2 = -(180 - num3);
            }
            return -num2;
        }

        private void DrawAngleArc(Graphics gr, System.Drawing.Point start, System.Drawing.Point end, int angle)
        {
            Pen pen = new Pen(base.dataCacheTool.Pen.Color)
            {
                DashStyle = DashStyle.Dash
            };
            // Square of side ArcSize centred on the start, so the arc radius is 25 pixels.
            Rectangle rect = new Rectangle(new System.Drawing.Point(start.X - 25, start.Y - 25), new Size(ArcSize, ArcSize));
            gr.DrawArc(pen, rect, 0f, (float)angle);
            // The horizontal baseline running 25 pixels right of the start is the zero-degree side
            // that the arc sweeps from.
            gr.DrawLine(pen, start, this.GetBaselineEnd(start));
        }

        private void DrawAngleLabel(Graphics gr, System.Drawing.Point start, string text)
        {
            System.Drawing.Point num = this.GetBaselineEnd(start);
            // The label sits 10 pixels right of and 7 pixels above the baseline end.
            num.Y -= 7;
            num.X += 10;
            base.DrawBilletWithText(gr, text, base.dataCacheTool.Font, num, default(Color));
        }

        private System.Drawing.Point GetBaselineEnd(System.Drawing.Point start)
        {
            return new System.Drawing.Point(start.X + 25, start.Y);
        }
    }
}
