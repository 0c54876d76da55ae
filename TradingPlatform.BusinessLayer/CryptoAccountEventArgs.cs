namespace TradingPlatform.BusinessLayer;

/// <summary>A crypto account's balance was added or changed.</summary>
public class CryptoAccountEventArgs : EventArgs
{
    public CryptoAssetBalances Balances { get; }
    public AccountBalanceEventReason Reason { get; }

    public CryptoAccountEventArgs(CryptoAssetBalances balances, AccountBalanceEventReason reason)
    {
        this.Balances = balances;
        this.Reason = reason;
    }
}
