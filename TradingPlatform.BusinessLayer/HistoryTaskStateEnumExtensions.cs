using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public static class HistoryTaskStateEnumExtensions
{
    /// <summary>The task state's description ("Ready", "Loading"…).</summary>
    public static string GetDescription(this HistoryTaskStateEnum value) => EnumExtensions.GetDescription(value);
}
