namespace TradingPlatform.BusinessLayer;

/// <summary>A language a text can be asked in (the table asks column headers in English).</summary>
public enum Language
{
    en,
    // the scalper's position info: the language its setting captions are asked in
    T,
}

public static partial class loc
{
    /// <summary>The text of a key in a plugin's localization group, in the given language (the key itself: no texts are loaded).</summary>
    public static string _(string key, string localizationGroup, Language language) => key;
}
