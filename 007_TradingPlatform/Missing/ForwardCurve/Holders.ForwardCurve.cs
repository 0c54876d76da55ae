// Forward curve / account performance (h/fwd): the group-panel tab's members of the hidden string holders Chars and
// Glyphs (their texts are absent): each is a marker made from its name.
namespace TradingPlatform.PresentationLayer.Renderers.Toolbar
{
    internal static partial class Chars
    {
        public const string MS = "{Chars.MS}";
    }

    internal static partial class Glyphs
    {
        public const string BurgerMenu = "{Glyphs.BurgerMenu}";
        public const string XClose = "{Glyphs.XClose}";
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The forward curve plates' font (Sansation): the interface's default family, as no font file is here.</summary>
    internal static class Sansation
    {
        public static System.Drawing.FontFamily FontFamily => FontProvider.GetDefaultFontFamily();
    }
}
