using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// One isolated margin pair of the account: its base and quote balances and its risk figures.
/// </summary>
[DataContract]
public class BinanceIsolatedMarginAssetInfo
{
    [DataMember(Name = "symbol")]
    public string Symbol { get; set; }

    [DataMember(Name = "baseAsset")]
    public BinanceIsolatedMarginAsset BaseAsset { get; set; }

    [DataMember(Name = "quoteAsset")]
    public BinanceIsolatedMarginAsset QuoteAsset { get; set; }

    [DataMember(Name = "isolatedCreated")]
    public bool IsolatedCreated { get; set; }

    [DataMember(Name = "enabled")]
    public bool Enabled { get; set; }

    [DataMember(Name = "marginLevel")]
    public decimal MarginLevel { get; set; }

    [DataMember(Name = "marginRatio")]
    public decimal MarginRatio { get; set; }

    [DataMember(Name = "indexPrice")]
    public decimal IndexPrice { get; set; }

    [DataMember(Name = "liquidatePrice")]
    public decimal LiquidatePrice { get; set; }

    public override string ToString() => Symbol ?? "";
}
