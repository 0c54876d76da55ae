namespace TradingPlatform.BusinessLayer;

/// <summary>An order-book snapshot in a DOM history: its bid and ask levels at one time.</summary>
public partial class HistoryItemDom : HistoryItem
{
    public List<HistoryItemLevel2> Bids { get; set; } = new();
    public List<HistoryItemLevel2> Asks { get; set; } = new();

    public override double this[PriceType priceType] => priceType switch
    {
        PriceType.Bid => this.Bids.Count > 0 ? this.Bids.Max(b => b.Price) : double.NaN,
        PriceType.Ask => this.Asks.Count > 0 ? this.Asks.Min(a => a.Price) : double.NaN,
        _ => double.NaN
    };
}
