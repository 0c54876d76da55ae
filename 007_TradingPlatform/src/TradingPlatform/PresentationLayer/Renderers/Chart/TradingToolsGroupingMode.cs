/*
 * Grouping modes for trading tools; Off is an alias of None, so both are 0.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum TradingToolsGroupingMode
    {
        None,
        
        Offset,
        
        OffsetWithOverlay,
        Off = None, // the renderer's name
    }
}
