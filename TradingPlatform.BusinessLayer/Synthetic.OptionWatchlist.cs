namespace TradingPlatform.BusinessLayer;

public partial class Synthetic
{
    /// <summary>A new synthetic of that name and price modifier with these legs (046's option watchlist: one per
    /// strategy group).</summary>
    public Synthetic(string name, SyntheticPriceModifierType priceModifierType, List<SyntheticItem> items)
        : this(name, priceModifierType)
    {
        this.Reinitialize(items);
    }
}
