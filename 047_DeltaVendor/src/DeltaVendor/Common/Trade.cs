using System;
using System.Text.Json.Serialization;

namespace DeltaVendor.Common;

/// <summary>
/// Price is nullable while Size always gets a value, zero when missing.
/// </summary>
internal class Trade
{
    private double? _price;
    [JsonPropertyName("price")]
    public double? Price { get => _price; set => _price = value; }

    private double _size;
    [JsonPropertyName("size")]
    public double Size { get => _size; set => _size = value; }

    private const string MakerRole = "maker";
    private const string TakerRole = "taker";

    [JsonPropertyName("buyer_role")]
    public string BuyerRole;

    [JsonPropertyName("seller_role")]
    public string SellerRole;

    /// <summary>
    /// A maker buyer means the seller took liquidity, so Sell; otherwise a taker buyer gives Buy.
    /// Any other pair, including null roles, gives Unspecified.
    /// </summary>
    public TradeSide Side => BuyerRole == MakerRole ? TradeSide.Sell : BuyerRole == TakerRole ? TradeSide.Buy : TradeSide.Unspecified;

    [JsonPropertyName("timestamp")]
    public long Timestamp;
    public DateTime Time => TimeHelper.FromTimestamp(Timestamp);
}
