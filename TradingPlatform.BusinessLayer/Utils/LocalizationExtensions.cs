namespace TradingPlatform.BusinessLayer;

/// <summary>Localization of texts written as method calls on the text itself.</summary>
public static partial class LocalizationExtensions
{
    /// <summary>The text in the current language (loc._).</summary>
    public static string _(this string key) => BusinessLayer.loc._(key);

    /// <summary>The text in the current language from a named localization provider (loc._).</summary>
    public static string _(this string key, string providerName) => BusinessLayer.loc._(key);

    /// <summary>The text in the current language (loc._).</summary>
    public static string loc(this string key, string t = null) => BusinessLayer.loc._(key, null, t);

    /// <summary>The text in the current language (loc._).</summary>
    public static string Localize(this string key) => BusinessLayer.loc._(key);
}
