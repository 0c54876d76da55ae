namespace TradingPlatform.BusinessLayer;

public static partial class LocKeyExtensions
{
    /// <summary>The same postfix form, as the heat map panel writes it ("Market heat map".key()).</summary>
    public static string key(this string text) => loc.key(text);
}
