namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>A text of a named localization group (022's futures symbol info names the group <c>group</c>); here the key itself.</summary>
    public static string _(string key, string group, bool grouped = true) => key;
}
