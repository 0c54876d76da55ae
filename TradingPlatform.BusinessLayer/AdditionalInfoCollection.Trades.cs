namespace TradingPlatform.BusinessLayer;

public partial class AdditionalInfoCollection
{
    /// <summary>The item of that id (KeyNotFoundException where there is none, as a dictionary's indexer).</summary>
    public AdditionalInfoItem this[string id] => this.TryGetItem(id, out var item) ? item : throw new KeyNotFoundException(id);
}
