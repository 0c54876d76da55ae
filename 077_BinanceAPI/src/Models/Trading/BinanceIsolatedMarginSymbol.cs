using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// A pair that can be traded on isolated margin (/sapi/v1/margin/isolated/allPairs).
/// </summary>
[DataContract]
public class BinanceIsolatedMarginSymbol
{
    [DataMember(Name = "symbol")]
    public string Symbol { get; set; }

    [DataMember(Name = "base")]
    public string BaseAsset { get; set; }

    [DataMember(Name = "quote")]
    public string QuoteAsset { get; set; }

    [DataMember(Name = "isMarginTrade")]
    public bool IsMarginTrade { get; set; }

    [DataMember(Name = "isBuyAllowed")]
    public bool IsBuyAllowed { get; set; }

    [DataMember(Name = "isSellAllowed")]
    public bool IsSellAllowed { get; set; }

    public override string ToString() => Symbol ?? "";
}
