namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An account of a crypto exchange: its balances are held per asset (MessageCryptoAssetBalances).</summary>
public class MessageCryptoAccount : MessageAccount
{
    /// <summary>How the exchange nets the account's positions.</summary>
    public NettingType NettingType { get; set; }
}
