namespace TradingPlatform.BusinessLayer;

public static partial class SettingItemExtensions
{
    public static void AddRange(this IList<SettingItem> items, IEnumerable<SettingItem> newItems)
    {
        if (newItems == null)
            return;
        foreach (var item in newItems)
            items.Add(item);
    }

    /// <summary>Writes the values of the extra fields into the settings of the same names.</summary>
    public static void UpdateValues(this IList<SettingItem> items, AdditionalInfoCollection additionalInfo)
    {
        if (additionalInfo == null)
            return;
        foreach (var info in additionalInfo)
        {
            var item = items.GetItemByName(info.Id);
            if (item != null)
                item.Value = info.Value;
        }
    }
}
