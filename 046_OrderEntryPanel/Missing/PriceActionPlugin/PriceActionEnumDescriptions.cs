using TradingPlatform.BusinessLayer.Utils;

namespace PriceActionPlugin;

/// <summary>The price action screen's enums shown by their [Description] (the pattern picker, pattern rows, results).</summary>
internal static class PriceActionEnumDescriptions
{
    public static string GetDescription(this PatternType value) => EnumExtensions.GetDescription(value);

    public static string GetDescription(this ActionType value) => EnumExtensions.GetDescription(value);
}
