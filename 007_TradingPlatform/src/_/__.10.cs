/*
 * Passes every screen point, the tool's pen and the window rectangle to 난.난낦.낿, after switching
 * that pen to round caps and joins on the first draw. Only the first and last points get handles,
 * and FindSelectedPoint returns -1, so no single point can be grabbed. Other hit testing and
 * movement stay with ToolView.
 */
namespace 냣
{
    using System;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    internal class 냣넍 : ToolView
    {
        public override string Title
        {
            get
            {
                return ((DrawingType)61).GetDescription();
            }
        }

        public 냣넍(DataCacheTool dataCacheTool) : base(dataCacheTool)
        {
        }

        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            try
            {
                PointF[] array = new PointF[screenPoints.Length];
                for (int i = 0; i < screenPoints.Length; i++)
                {
                    array[i] = new PointF(screenPoints[i][0], screenPoints[i][1]);
                }
                Rectangle rectangle = ww.Rectangle;
                // Checking StartCap makes the change happen once. It alters the tool's own Pen, so
                // every later use of that pen gets round caps and joins and a miter limit of 1.125
                // times its width.
                if (base.dataCacheTool.Pen.StartCap != LineCap.Round)
                {
                    base.dataCacheTool.Pen.MiterLimit = base.dataCacheTool.Pen.Width * 1.125f;
                    base.dataCacheTool.Pen.LineJoin = LineJoin.Round;
                    base.dataCacheTool.Pen.EndCap = LineCap.Round;
                    base.dataCacheTool.Pen.StartCap = LineCap.Round;
                }
                난.난낦.낿(gr, base.dataCacheTool.Pen, array, rectangle);
                base.Draw(gr, ww, param);
            }
            catch (Exception ex)
            {
                // Failures are logged at Trace level, and the frame continues without this tool.
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Trace, null);
            }
        }

        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Selection and all-points drawing both show only the two end handles.
            this.DrawEndPoints(gr, ww);
        }

        protected override void DrawAllPoints(Graphics gr, ChartWindow ww)
        {
            this.DrawEndPoints(gr, ww);
        }

        private void DrawEndPoints(Graphics gr, ChartWindow window)
        {
            base.DrawPoint(gr, window, screenPoints[0][0], screenPoints[0][1], false);
            base.DrawPoint(gr, window, screenPoints[screenPoints.Length - 1][0], screenPoints[screenPoints.Length - 1][1], false);
        }

        protected override int FindSelectedPoint(int x, int y)
        {
            return -1;
        }
    }
}
