// Chart leftovers: members of the hidden string holder Strings that the chart-side files call as
// methods (their texts are absent): each returns a marker made from its own name; no text is guessed.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static partial class Strings
    {
        public static string ExtensionFontFamily() => "{Strings.ExtensionFontFamily}";
        public static string PercentSuffix() => "{Strings.PercentSuffix}";
        public static string PriceSeparatorStart() => "{Strings.PriceSeparatorStart}";
        public static string PriceSeparatorEnd() => "{Strings.PriceSeparatorEnd}";
        public static string ShowAllExtensions() => "{Strings.ShowAllExtensions}";
        public static string HideAllExtensions() => "{Strings.HideAllExtensions}";
        public static string ShowAllExtensionLines() => "{Strings.ShowAllExtensionLines}";
        public static string HideAllExtensionLines() => "{Strings.HideAllExtensionLines}";
    }
}
