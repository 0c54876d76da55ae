using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Isolated margin account (/sapi/v1/margin/isolated/account): one entry per isolated pair.
/// </summary>
[DataContract]
public class BinanceIsolatedMarginAccountInformation
{
    [DataMember(Name = "assets")]
    public BinanceIsolatedMarginAssetInfo[] Assets { get; set; }

    [DataMember(Name = "totalAssetOfBtc")]
    public decimal TotalAssetOfBtc { get; set; }

    [DataMember(Name = "totalLiabilityOfBtc")]
    public decimal TotalLiabilityOfBtc { get; set; }

    [DataMember(Name = "totalNetAssetOfBtc")]
    public decimal TotalNetAssetOfBtc { get; set; }

    public override string ToString() => $"{Assets?.Length} pairs";
}
