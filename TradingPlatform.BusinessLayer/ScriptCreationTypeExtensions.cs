using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public static class ScriptCreationTypeExtensions
{
    /// <summary>The kind's display text: its [Description], else its name.</summary>
    public static string GetDescription(this ScriptCreationType type) => EnumExtensions.GetDescription(type);
}
