using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

/// <summary>A condition's text (its [Description], else its name) for the alert condition editor.</summary>
public static class ExpressionOperandConditionDescriptions
{
    public static string GetDescription(this ExpressionOperandCondition value) => EnumExtensions.GetDescription(value);
}
