using System.Drawing;
using System.Drawing.Drawing2D;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// LineArrow tool render instance
    /// </summary>
    public class LineArrowToolView : LineToolView
    {
        private LineArrowDataCacheTool lineArrowDataCacheTool;
        /// <summary>
        /// The custom arrow cap is captured so it can be restored after being replaced by a
        /// flat cap.
        /// </summary>
        private CustomLineCap cachedEndCap;
        /// <inheritdoc />
        public override string Title => g.qf.냴낵();

        /// <summary>
        /// Constructs a graphical representation of a LineArrow object.
        /// </summary>
        /// <param name="tool">DataCacheTool</param>
        public LineArrowToolView(DataCacheTool tool) : base(tool)
        {
            var lineArrowTool = dataCacheTool as LineArrowDataCacheTool;
            if (lineArrowTool == null)
                return;

            lineArrowDataCacheTool = lineArrowTool;

            if (lineArrowDataCacheTool.Pen.EndCap == LineCap.Custom)
            {
                cachedEndCap = lineArrowDataCacheTool.Pen.CustomEndCap;
            }
        }

        /// <inheritdoc />
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            if (lineArrowDataCacheTool != null)
            {
                // When the end point is above the visible area the arrowhead is hidden with a flat
                // cap; this changes the shared pen on the tool.
                if (screenPoints[1][1] < 0)
                {
                    if (lineArrowDataCacheTool.Pen.EndCap == LineCap.Custom)
                        cachedEndCap = lineArrowDataCacheTool.Pen.CustomEndCap;
                    lineArrowDataCacheTool.Pen.EndCap = LineCap.Flat;
                }
                else if (cachedEndCap != null)
                {
                    lineArrowDataCacheTool.Pen.CustomEndCap = cachedEndCap;
                }
            }

            base.Draw(gr, ww, param);
        }
    }
}
