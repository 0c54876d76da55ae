namespace TradingPlatform.BusinessLayer
{
    public static partial class SelectItemExtensions
    {
        /// <summary>The first item whose value equals the given one, or null (the chart names the value's type).</summary>
        public static SelectItem GetItemByValue<T>(this IEnumerable<SelectItem> items, T value) =>
            items.GetItemByValue((object)value);
    }
}
