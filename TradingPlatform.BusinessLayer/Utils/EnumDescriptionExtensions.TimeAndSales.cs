namespace TradingPlatform.BusinessLayer;

/// <summary>Texts of the optional trade fields 046's time and sales shows (none where the field is unset).</summary>
public static class TradeFlagDescriptionExtensions
{
    public static string GetDescription(this AggressorFlag? value) => value.HasValue ? Utils.EnumExtensions.GetDescription(value.Value) : null;

    public static string GetDescription(this TickDirection? value) => value.HasValue ? Utils.EnumExtensions.GetDescription(value.Value) : null;
}
