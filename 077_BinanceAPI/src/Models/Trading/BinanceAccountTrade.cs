using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// One fill of the account (spot/margin myTrades, futures userTrades).
/// </summary>
[DataContract]
public class BinanceAccountTrade : IBinanceUniqueObject
{
    private string side;

    [DataMember(Name = "symbol")]
    public string Symbol { get; set; }

    [DataMember(Name = "id")]
    public long Id { get; set; }

    [DataMember(Name = "orderId")]
    public long OrderId { get; set; }

    [DataMember(Name = "price")]
    public decimal Price { get; set; }

    [DataMember(Name = "qty")]
    public decimal Quantity { get; set; }

    [DataMember(Name = "quoteQty")]
    public decimal QuoteQuantity { get; set; }

    [DataMember(Name = "commission")]
    public decimal Commission { get; set; }

    [DataMember(Name = "commissionAsset")]
    public string CommissionAsset { get; set; }

    [DataMember(Name = "time")]
    public long Time { get; set; }

    /// <summary>
    /// Futures trades carry "side"; spot and margin trades only "isBuyer", so the side follows from it.
    /// </summary>
    [DataMember(Name = "side")]
    public string Side
    {
        get => side ?? (IsBuyer ? "BUY" : "SELL");
        set => side = value;
    }

    [DataMember(Name = "isBuyer")]
    public bool IsBuyer { get; set; }

    /// <summary>Futures name of isBuyer.</summary>
    [DataMember(Name = "buyer")]
    private bool Buyer { set => IsBuyer = value; }

    [DataMember(Name = "isMaker")]
    public bool IsMaker { get; set; }

    /// <summary>Futures name of isMaker.</summary>
    [DataMember(Name = "maker")]
    private bool Maker { set => IsMaker = value; }

    [DataMember(Name = "isBestMatch")]
    public bool IsBestMatch { get; set; }

    [DataMember(Name = "realizedPnl")]
    public decimal RealizedPnl { get; set; }

    [DataMember(Name = "positionSide")]
    public string PositionSide { get; set; }

    public override string ToString() => $"{Symbol} | {Id} | {Side} {Quantity} @ {Price}";
}
