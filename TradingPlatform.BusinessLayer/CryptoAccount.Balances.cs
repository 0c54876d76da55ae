using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class CryptoAccount
{
    /// <summary>A balance was added (BalanceUpdate) or its values changed (ValuesUpdate).</summary>
    public event EventHandler<CryptoAccountEventArgs> BalanceUpdated;

    /// <summary>The account's balance of that asset (false where it holds none).</summary>
    public bool TryGetAssetBalances(string assetId, out CryptoAssetBalances balances)
    {
        lock (this.Balances)
            balances = this.Balances.FirstOrDefault(b => b.AssetId == assetId);
        return balances != null;
    }

    /// <summary>
    /// Applies a vendor's balance message: the asset's balance is updated in place, or added when the account does not
    /// hold that asset yet; then BalanceUpdated is raised with the reason.
    /// </summary>
    internal CryptoAssetBalances ApplyBalances(MessageCryptoAssetBalances message)
    {
        CryptoAssetBalances balances;
        AccountBalanceEventReason reason;
        lock (this.Balances)
        {
            balances = this.Balances.FirstOrDefault(b => b.AssetId == message.AssetId);
            reason = balances == null ? AccountBalanceEventReason.BalanceUpdate : AccountBalanceEventReason.ValuesUpdate;
            if (balances == null)
            {
                balances = new CryptoAssetBalances
                {
                    Asset = this.Connection?.BusinessObjects.GetOrCreateAsset(message.AssetId) ?? new Asset(message.AssetId),
                    Connection = this.Connection
                };
                this.Balances.Add(balances);
            }
            balances.Update(message);
        }
        this.BalanceUpdated?.Invoke(this, new CryptoAccountEventArgs(balances, reason));
        return balances;
    }
}
