using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class BusinessObjects
{
    /// <summary>
    /// A vendor's balance of one asset: it goes to the crypto account it names (one the vendor gave as a
    /// MessageCryptoAccount). A plain account, or an account not known, holds no asset balances: skipped.
    /// </summary>
    internal CryptoAssetBalances AddOrUpdate(MessageCryptoAssetBalances message)
    {
        if (message?.AccountId == null || message.AssetId == null)
            return null;
        return (this.GetAccount(message.AccountId) as CryptoAccount)?.ApplyBalances(message);
    }
}
