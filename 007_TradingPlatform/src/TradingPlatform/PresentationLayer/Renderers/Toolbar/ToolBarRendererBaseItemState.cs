/*
 * States a toolbar item can be in; None is 0 and so the default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public enum ToolBarRendererBaseItemState { None, Hover, Clicked,
    Hot,
    Normal,
    Pressed,
    Regular,
 }
}
