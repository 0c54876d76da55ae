// Chart centre: the font sources the chart renderers read and the font set lacks: the family of the
// interface's elements (the set's default family), a provider and the theme's family that hand it out, the plates'
// font name (Lato; Consolas where the caller asks for it, on Unix) and the platform test the plates pass.
using System;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Plugins
{
    public partial class Fonts
    {
        /// <summary>The family of the interface's elements: the set's default family.</summary>
        public FontFamily Element => this.defaultFontFamily;
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class FontProvider
    {
        public static FontFamily GetDefaultFontFamily() => Resources.Fonts?.Element ?? FontFamily.GenericSansSerif;
    }

    internal static class CurrentTheme
    {
        public static FontFamily FontFamily => FontProvider.GetDefaultFontFamily();
    }

    internal static class FontController
    {
        public static string GetLatoFontNameOrConsolasOn(bool condition) => condition ? "Consolas" : "Lato";
    }

    internal static class PlatformUtils
    {
        public static bool IsUnix => OperatingSystem.IsLinux() || OperatingSystem.IsMacOS() || OperatingSystem.IsFreeBSD();
    }
}
