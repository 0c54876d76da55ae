/*
 * Draws one 45-degree line from the first anchor up to the top edge, or down to the bottom edge
 * when the tool is mirrored, and hit-tests along that line. DrawGannLine stores the end in
 * pointEnd, so IsSelectCheck uses the end from the latest draw, or the default point before any
 * draw.
 */
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Interfaces;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// GannLine tool render instance
    /// </summary>
    public class GannLineToolView : ToolView
    {
        /// <inheritdoc />
        public override string Title => g.qf.낗냽();

        private Point pointBegin;
        private Point pointEnd;
        /// <summary>
        /// Constructs a graphical representation of a GannLine object.
        /// </summary>
        /// <param name="dcTool">DataCacheTool</param>
        public GannLineToolView(DataCacheTool dcTool) : base(dcTool)
        {
        }

        /// <inheritdoc />
        public override bool IsSelectCheck(int x, int y, Rectangle screenRect)
        {
            return IsSelectedLineWithRay(new Point(screenPoints[0][0], screenPoints[0][1]), pointEnd, screenRect, x, y);
        }

        private void DrawGannLine(Graphics gr, ChartWindow ww, bool highlight)
        {
            var tool = dataCacheTool as GannLineDataCacheTool;
            bool mirrored = tool.mirrored;
            var pen = highlight ? tool.PenHighlight : tool.Pen;

            var clientRect = ww.ClientRectangle;
            pointBegin = new Point(screenPoints[0][0], screenPoints[0][1]);

            // Math.Tan(Math.Atan(1)) is 1, so the horizontal run equals the vertical distance. An
            // anchor at (200, 150) ends at (350, 0); mirrored in a 400 px high area, it ends at
            // (450, 400).
            if(mirrored)
            {
                pointEnd = new Point(screenPoints[0][0] + (int)((clientRect.Height - screenPoints[0][1]) / Math.Tan(Math.Atan(1))), clientRect.Height);
            }
            else
            {
                pointEnd = new Point(screenPoints[0][0] + (int)(screenPoints[0][1] / Math.Tan(Math.Atan(1))), 0);
            }

            DrawLineWithRay(gr, ww, pointBegin.X, pointBegin.Y, pointEnd.X, pointEnd.Y, tool.RayType, pen, tool.PenRay, highlight, tool.PenHalo);
        }

        /// <inheritdoc />
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            DrawGannLine(gr, ww, false);
            base.Draw(gr, ww, param);
        }

        /// <inheritdoc />
        protected override void DrawSelection(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (AllowSelection())
            {
                DrawGannLine(gr, ww, true);
            }

            // Runs whether or not selection is allowed.
            base.DrawSelection(gr, ww, param);
        }
    }
}
