using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public static class SessionTypeExtensions
{
    /// <summary>The session type's description (its name where it has none).</summary>
    public static string GetDescription(this SessionType value) => EnumExtensions.GetDescription(value);
}
