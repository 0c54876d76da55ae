namespace TradingPlatform.BusinessLayer;

/// <summary>An item that names the two sides of a trade (the buyer's and the seller's market participant).</summary>
public interface IBuyerSellerData
{
    string Buyer { get; }
    string Seller { get; }
}
