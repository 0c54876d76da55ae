/*
 * Horizontal placement choices for a toolbar item; Left is 0 and so the default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public enum ToolBarRendererBaseItemHorizontalAligment { Left, Right,
    Center,
    Near,
    Stretch,
 }
}
