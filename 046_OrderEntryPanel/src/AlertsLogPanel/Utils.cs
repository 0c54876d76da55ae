/*
 * Creates a new text-only toolbar button with fixed height, padding and text offset on each call;
 * callers set its text and click handlers themselves.
 */
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace AlertsLogPanel
{
    /// <summary>
    /// This class contains some useful methods
    /// </summary>
    internal class Utils
    {
        public static ToolBarRendererButtonItem CreateDefaultButton()
        {
            return new ToolBarRendererButtonItem()
            {
                ContentType = ToolBarRendererButtonItemContentType.Text,
                TextCorrectionY = -2,
                Height = 20,
                Padding = 5,
            };
        }
    }
}
