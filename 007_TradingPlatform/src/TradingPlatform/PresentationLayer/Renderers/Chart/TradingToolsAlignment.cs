/*
 * Whether chart trading tools are aligned left or right.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum TradingToolsAlignment
    {
        Left, 
        Right
    }
}
