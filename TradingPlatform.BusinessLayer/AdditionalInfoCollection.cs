using System.Collections;

namespace TradingPlatform.BusinessLayer;

/// <summary>Extra fields of an order or object, by id.</summary>
public partial class AdditionalInfoCollection : IEnumerable<AdditionalInfoItem>
{
    private readonly List<AdditionalInfoItem> items;

    public AdditionalInfoCollection(params AdditionalInfoItem[] items)
    {
        this.items = items?.ToList() ?? new List<AdditionalInfoItem>();
    }

    public bool TryGetItem(string id, out AdditionalInfoItem item)
    {
        item = this.items.FirstOrDefault(i => i.Id == id);
        return item != null;
    }

    public IEnumerator<AdditionalInfoItem> GetEnumerator() => this.items.GetEnumerator();
    IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
}
