namespace TradingPlatform.BusinessLayer;

public partial class AdditionalInfoCollection
{
    /// <summary>The number of extra fields (046's modify order screen shows them where there are any).</summary>
    public int Count => this.items.Count;
}
