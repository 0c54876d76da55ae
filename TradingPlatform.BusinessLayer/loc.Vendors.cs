namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>A text with its translator's comment and localization group; shown as written (no tables here).</summary>
    public static string _(string key, string comment = null, string localizationGroup = null, string iLogger = null) => key;

    /// <summary>A localization key, kept to be translated where it is shown; here the key itself.</summary>
    public static string key(string key, string comment = null) => key;
}
