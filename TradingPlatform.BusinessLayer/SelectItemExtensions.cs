namespace TradingPlatform.BusinessLayer;

public static partial class SelectItemExtensions
{
    /// <summary>The first item whose value equals the given one, or null.</summary>
    public static SelectItem GetItemByValue(this IEnumerable<SelectItem> items, object value) =>
        items?.FirstOrDefault(item => Equals(item.Value, value));
}
