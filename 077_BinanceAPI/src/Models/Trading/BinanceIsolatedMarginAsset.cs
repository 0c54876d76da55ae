using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// One side (base or quote) of an isolated margin pair.
/// </summary>
[DataContract]
public class BinanceIsolatedMarginAsset : IBinanceMarginBalance
{
    [DataMember(Name = "asset")]
    public string Asset { get; set; }

    [DataMember(Name = "borrowEnabled")]
    public bool BorrowEnabled { get; set; }

    [DataMember(Name = "repayEnabled")]
    public bool RepayEnabled { get; set; }

    [DataMember(Name = "borrowed")]
    public decimal? Borrowed { get; set; }

    [DataMember(Name = "free")]
    public decimal? Free { get; set; }

    [DataMember(Name = "interest")]
    public decimal? Interest { get; set; }

    [DataMember(Name = "locked")]
    public decimal? Locked { get; set; }

    [DataMember(Name = "netAsset")]
    public decimal? NetAsset { get; set; }

    [DataMember(Name = "netAssetOfBtc")]
    public decimal? NetAssetOfBtc { get; set; }

    [DataMember(Name = "totalAsset")]
    public decimal? TotalAsset { get; set; }

    /// <summary>
    /// Borrowed plus interest; null unless both are known.
    /// </summary>
    public decimal? Debt => Borrowed is null || Interest is null ? null : Borrowed.Value + Interest.Value;

    public override string ToString() => $"{Asset} | {Free} free | {Borrowed} borrowed";
}
