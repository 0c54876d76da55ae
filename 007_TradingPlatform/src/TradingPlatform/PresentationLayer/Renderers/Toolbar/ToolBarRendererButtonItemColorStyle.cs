/*
 * Color styles for a toolbar button item; Custom is 0 and so the default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public enum ToolBarRendererButtonItemColorStyle { Custom, Default, Accent,
    Active,
    FontColor,
    Glyph,
    Inactive,
    OnlyBackground,
 }
}
