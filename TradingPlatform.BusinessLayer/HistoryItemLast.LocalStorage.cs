namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemLast : IBuyerSellerData
{
    /// <summary>Which way the trade's price moved from the trade before it.</summary>
    public TickDirection TickDirection { get; set; }

    public double OpenInterest { get; set; } = double.NaN;
    public double FundingRate { get; set; } = double.NaN;

    /// <summary>The buyer's and the seller's market participant, where the feed names them.</summary>
    public string Buyer { get; set; }
    public string Seller { get; set; }
}
