/*
 * Modes for an image button item; Image is 0 and so the default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public enum ToolBarRendererImageButtonItemMode { Image, Glyph,
    ActivePressed,
    CheckButton,
    Icon,
    ImageOnly,
    Push,
    SuggestedSizeWithoutMargin,
    Text,
    Toggle,
 }
}
