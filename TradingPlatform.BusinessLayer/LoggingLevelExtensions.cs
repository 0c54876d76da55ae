using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public static class LoggingLevelExtensions
{
    /// <summary>The level's display text: its [Description], else its name.</summary>
    public static string GetDescription(this LoggingLevel level) => EnumExtensions.GetDescription(level);
}
