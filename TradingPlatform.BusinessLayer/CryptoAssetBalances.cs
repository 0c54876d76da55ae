namespace TradingPlatform.BusinessLayer;

/// <summary>A crypto account's balance of one asset.</summary>
public partial class CryptoAssetBalances
{
    public Asset Asset { get; set; }
    public string AssetId { get; set; }
    public double TotalBalance { get; set; }
    public double AvailableBalance { get; set; }
    public double ReservedBalance { get; set; }
}
