namespace TradingPlatform.BusinessLayer;

public static partial class LocalizationExtensions
{
    /// <summary>The text in the current language, looked up in a localization group (a plugin's own texts).</summary>
    public static string Localize(this string key, string localizationGroup) => BusinessLayer.loc._(key, null, localizationGroup);
}
