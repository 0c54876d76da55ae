namespace TradingPlatform.BusinessLayer.Utils.Extensions;

public static class SyntheticPriceModifierTypeExtensions
{
    /// <summary>The modifier's [Description] text, or its name.</summary>
    public static string GetDescription(this SyntheticPriceModifierType value) => EnumExtensions.GetDescription(value);
}
