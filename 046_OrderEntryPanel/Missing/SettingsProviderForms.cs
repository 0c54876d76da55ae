namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>The typed form of ISettingsProvider.GetSettingValue the message box calls: the host's value when it is
    /// of that type, else the type's default.</summary>
    internal static class SettingsProviderForms
    {
        public static T GetSettingValue<T>(this ISettingsProvider settings, string settingKey)
            => settings.GetSettingValue(settingKey) is T value ? value : default;
    }
}
