// Forward curve: the plates' font.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>The forward curve plates' font (Sansation): the interface's default family, as no font file is here.</summary>
    internal static class Sansation
    {
        public static System.Drawing.FontFamily FontFamily => FontProvider.GetDefaultFontFamily();
    }
}
