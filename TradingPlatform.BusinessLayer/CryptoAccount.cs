using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>An account that holds balances of several assets (a crypto exchange account).</summary>
public partial class CryptoAccount : Account
{
    /// <summary>The account's balances, one per asset.</summary>
    public List<CryptoAssetBalances> Balances { get; } = new();

    internal CryptoAccount(MessageCryptoAccount message, Connection connection)
        : base(message, connection)
    {
    }
}
