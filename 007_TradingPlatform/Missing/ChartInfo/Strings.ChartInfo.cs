// Chart info area: members of the hidden string holder Strings that the chart widgets call (their
// texts are absent): each returns a marker made from its own name; no text is guessed. The context-menu plugin's name is
// the holder PluginSettingsPredefinedKeys' (the name the host's context menu is opened under elsewhere).
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static partial class Strings
    {
        public static string FontName() => "{Strings.FontName}";
        public static string ContextMenuPluginName() => PluginSettingsPredefinedKeys.ContextMenuPluginName;
        public static string SettingsPopupPluginName() => "{Strings.SettingsPopupPluginName}";
        public static string DataKey() => "{Strings.DataKey}";
        public static string SizeKey() => "{Strings.SizeKey}";
        public static string LocationKey() => "{Strings.LocationKey}";
    }
}
