// Chart centre: stand-in for the hidden string holder PluginStrings the profile footprint reads (its
// settings groups' names; the texts are absent): each member returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    internal static class PluginStrings
    {
        public static string ContentSettingsPrefix() => "{PluginStrings.ContentSettingsPrefix}";
        public static string ContentSettingsSeparatorPrefix() => "{PluginStrings.ContentSettingsSeparatorPrefix}";
        public static string GeneralSeparatorName() => "{PluginStrings.GeneralSeparatorName}";
        public static string GeneralContentSettingsName() => "{PluginStrings.GeneralContentSettingsName}";
    }
}
