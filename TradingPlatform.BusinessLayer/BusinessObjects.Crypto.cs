using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class BusinessObjects
{
    /// <summary>
    /// A vendor's balance of one asset: it goes to the crypto account it names; an account not known yet is created as
    /// a crypto account. An account the vendor gave as a plain (non-crypto) account holds no asset balances: skipped.
    /// </summary>
    internal CryptoAssetBalances AddOrUpdate(MessageCryptoAssetBalances message)
    {
        if (message?.AccountId == null || message.AssetId == null)
            return null;
        var account = this.accounts.GetOrAdd(message.AccountId,
            id => new CryptoAccount(new MessageCryptoAccount { AccountId = id }, this.connection));
        return (account as CryptoAccount)?.ApplyBalances(message);
    }
}
