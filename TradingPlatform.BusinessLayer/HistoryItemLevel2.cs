namespace TradingPlatform.BusinessLayer;

/// <summary>One order-book level update in a level2 history: its side, price, size, and whether the level closed.</summary>
public partial class HistoryItemLevel2 : HistoryItem
{
    /// <summary>The level's identifier (the quote id, or the price where the book has no ids).</summary>
    public string Id { get; set; }
    public double Price { get; set; } = double.NaN;
    public double Size { get; set; }
    public QuotePriceType PriceType { get; set; }

    /// <summary>Whether this update removed the level.</summary>
    public bool Closed { get; set; }

    public override double this[PriceType priceType] => priceType switch
    {
        BusinessLayer.PriceType.Open or BusinessLayer.PriceType.High or BusinessLayer.PriceType.Low or BusinessLayer.PriceType.Close
            or BusinessLayer.PriceType.Last => this.Price,
        BusinessLayer.PriceType.Bid => this.PriceType == QuotePriceType.Bid ? this.Price : double.NaN,
        BusinessLayer.PriceType.Ask => this.PriceType == QuotePriceType.Ask ? this.Price : double.NaN,
        BusinessLayer.PriceType.BidSize => this.PriceType == QuotePriceType.Bid ? this.Size : double.NaN,
        BusinessLayer.PriceType.AskSize => this.PriceType == QuotePriceType.Ask ? this.Size : double.NaN,
        BusinessLayer.PriceType.Volume => this.Size,
        _ => double.NaN
    };
}
