// Chart centre: the first-letter case helpers the SL/TP plate uses to tell its stop-loss glyph (lower case)
// from its take-profit glyph (upper case).
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static class StringCaseExtensions
    {
        public static string lcFirst(this string text)
            => string.IsNullOrEmpty(text) ? text : char.ToLowerInvariant(text[0]) + text.Substring(1);

        public static string ucFirst(this string text)
            => string.IsNullOrEmpty(text) ? text : char.ToUpperInvariant(text[0]) + text.Substring(1);
    }
}
