namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>A text of a localization group (007's power-trades colouring modes name the group <c>t</c>); here the key itself.</summary>
    public static string _(string key, string t) => key;
}
