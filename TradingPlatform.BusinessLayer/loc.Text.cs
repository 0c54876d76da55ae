namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>The text (callers name it `text:`); no translation is held.</summary>
    public static string _(string text) => text;
}
