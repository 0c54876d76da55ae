namespace TradingPlatform.BusinessLayer;

/// <summary>The postfix form of <see cref="loc.key(string)"/> the panels use ("New workspace".Key()).</summary>
public static partial class LocKeyExtensions
{
    public static string Key(this string text) => loc.key(text);
}
