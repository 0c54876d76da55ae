/*
 * Content kinds for a toolbar button: image, text or combinations of them; Image is 0 and so the
 * default.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    public enum ToolBarRendererButtonItemContentType { Image, Text, ImageWithText, ImageWithSuffix,
    Glyph,
    IconText,
    ImageOnly,
    OnlyText,
    TextAndArrow,
    TextAndGlyph,
    TextOnly,
    WithText,
 }
}
