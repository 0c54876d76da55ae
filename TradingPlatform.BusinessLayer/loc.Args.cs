namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>A localized text with one argument put in its {0} place (a text without a place is returned as it is).</summary>
    public static string _(string key, object arg) => key != null && key.Contains("{0}") ? string.Format(key, arg) : key;
}
