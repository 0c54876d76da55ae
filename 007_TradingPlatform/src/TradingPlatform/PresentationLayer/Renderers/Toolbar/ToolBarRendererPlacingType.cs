/*
 * Horizontal and Top alias Horisontal (0); Right follows Top, so it gets 1, the same value as
 * Vertical, and Wrap gets 2.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public enum ToolBarRendererPlacingType { Horisontal, Vertical,
    Horizontal = Horisontal,
    Top = Horisontal,
    Right,
    Wrap,
 }
}
