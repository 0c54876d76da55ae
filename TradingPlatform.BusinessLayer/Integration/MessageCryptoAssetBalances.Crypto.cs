namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageCryptoAssetBalances
{
    /// <summary>What the account owes in this asset (margin borrowing).</summary>
    public double Debt { get; set; }
    public double EquityInBTC { get; set; } = double.NaN;
}
