using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>The balance's values a crypto exchange reports beside total/available/reserved (MessageCryptoAssetBalances).</summary>
public partial class CryptoAssetBalances
{
    public double Debt { get; set; }
    public double Equity { get; set; }
    public double EquityInBTC { get; set; }
    public double TotalInBTC { get; set; }
    public double TotalInUSD { get; set; }

    /// <summary>The connection of the account holding this balance.</summary>
    public Connection Connection { get; set; }

    /// <summary>Takes the message's values (the asset stays as it was found by the message's AssetId).</summary>
    internal void Update(MessageCryptoAssetBalances message)
    {
        this.AssetId = message.AssetId;
        this.TotalBalance = message.TotalBalance;
        this.AvailableBalance = message.AvailableBalance;
        this.ReservedBalance = message.ReservedBalance;
        this.Debt = message.Debt;
        this.Equity = message.Equity;
        this.EquityInBTC = message.EquityInBTC;
        this.TotalInBTC = message.TotalInBTC;
        this.TotalInUSD = message.TotalInUSD;
    }
}
