namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A balance calculator of margin trading (futures): the balance is the account's in the balance currency (the
/// symbol's quoting currency), and the order's total is its initial margin, its value at the fill price over the
/// leverage. It follows the account's updates.
/// </summary>
public class MarginBasedBalanceCalculator : MultiAssetBalanceCalculator
{
    private Account account;

    protected override string BalanceCurrency => this.CurrentSymbol?.QuotingCurrency?.Id;

    /// <summary>What the account has for the order in the balance currency.</summary>
    protected virtual double? GetAvailableForOrder() => base.GetAvailableBalance();

    /// <summary>The leverage of the order (null: unknown, no margin reckoned).</summary>
    protected virtual int? GetLeverage() => 1;

    protected override double? GetAvailableBalance() => this.GetAvailableForOrder();

    protected override double? GetTotal() => this.GetLeverage() is int leverage and > 0 ? base.GetTotal() / leverage : null;

    protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
    {
        base.PopulateAction(orderSettings, requestParameters);
        if (this.account == this.CurrentAccount)
            return;
        if (this.account != null)
            this.account.Updated -= this.CurrentAccountOnUpdated;
        this.account = this.CurrentAccount;
        if (this.account != null)
            this.account.Updated += this.CurrentAccountOnUpdated;
    }

    protected virtual void CurrentAccountOnUpdated(Account account)
    {
        this.UpdateTotalLink();
        this.Recalculate();
    }

    /// <summary>Finds the balance again (the balance currency may have changed).</summary>
    protected void UpdateBalanceAsset() => this.UpdateTotalLink();

    public override void Dispose()
    {
        if (this.account != null)
            this.account.Updated -= this.CurrentAccountOnUpdated;
        this.account = null;
    }
}
