namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The balance of one asset on a crypto account.</summary>
public partial class MessageCryptoAssetBalances : Message
{
    public string AccountId { get; set; }
    public string AssetId { get; set; }
    public double TotalBalance { get; set; }
    public double AvailableBalance { get; set; }
    public double ReservedBalance { get; set; }
    public double Equity { get; set; }
    public double TotalInUSD { get; set; } = double.NaN;
    public double TotalInBTC { get; set; } = double.NaN;
}
