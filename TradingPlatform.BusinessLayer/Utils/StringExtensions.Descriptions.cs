namespace TradingPlatform.BusinessLayer;

public static partial class StringExtensions
{
    /// <summary>The enum value whose [Description] (or name) is the text; the value is left as it was where none is
    /// (046's alert condition editor reads a chosen condition back, vendors read setting values).</summary>
    public static bool TryParseDescription<T>(this string text, ref T value) where T : struct, Enum
    {
        if (text == null)
            return false;
        foreach (var candidate in Enum.GetValues<T>())
        {
            if (Utils.EnumExtensions.GetDescription(candidate) == text)
            {
                value = candidate;
                return true;
            }
        }
        return false;
    }
}
