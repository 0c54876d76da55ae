/*
 * Renders the tool through its InfoLineDataCacheTool's renderer, feeding it the two screen points
 * as the mouse-down and current mouse positions.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Formatters;
using TradingPlatform.PresentationLayer.Plugins.Interfaces;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// InfoLine tool render instance
    /// </summary>
    public class InfoLineToolView : ToolView
    {
        /// <inheritdoc />
        public override string Title => g.qf.낗낹();

        private InfoLineDataCacheTool tool;

        /// <summary>
        /// Constructs a graphical representation of a InfoLine object.
        /// </summary>
        /// <param name="dcTool">DataCacheTool</param>
        public InfoLineToolView(DataCacheTool dcTool) : base(dcTool)
        {
            // Explicit cast, so a tool of another type throws here.
            tool = (InfoLineDataCacheTool)dataCacheTool;
        }

        /// <inheritdoc />
        public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
        {
            // Both positions are set before 냯 and then 낿 are called, in that order; base.Draw runs
            // even when there is no renderer.
            if (tool?.Renderer != null)
            {
                tool.Renderer.MouseDownPosition = new Point(screenPoints[0][0], screenPoints[0][1]);
                tool.Renderer.CurrentMousePosition = new Point(screenPoints[1][0], screenPoints[1][1]);
                tool.Renderer.냯();
                tool.Renderer.낿(gr, param, ww);
            }

            base.Draw(gr, ww, param);
        }
    }
}
