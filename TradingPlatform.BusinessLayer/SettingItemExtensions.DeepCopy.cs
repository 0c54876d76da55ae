namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    /// <summary>Copies of the settings (each the same kind, its inner settings copied too), so edits leave the originals.</summary>
    public static IEnumerable<SettingItem> DeepCopy(this IEnumerable<SettingItem> items) => items?.Select(i => i?.GetCopy());
}
