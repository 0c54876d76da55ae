namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A balance calculator of an order form on the account's asset balances (a vendor gives one per symbol and account):
/// it takes the form's request, keeps the balance of the asset the order spends (the quoting currency buying, the
/// product selling) and reckons the order's total (its value at the fill price) from its quantity.
/// </summary>
public class MultiAssetBalanceCalculator : IBalanceCalculator
{
    /// <summary>Populate reckons on the thread pool (the figures follow a moment later).</summary>
    public bool AsyncBehavior { get; set; }

    public double CurrentFillPrice { get; set; } = double.NaN;

    /// <summary>The order's quantity (NaN before the form's request comes).</summary>
    public double Quantity { get; private set; } = double.NaN;

    /// <summary>What the order takes of the balance, in the balance's asset (NaN where it can't be reckoned).</summary>
    public double Total { get; private set; } = double.NaN;

    protected OrderRequestParameters RequestParameters { get; private set; }

    protected Symbol CurrentSymbol => this.RequestParameters?.Symbol;

    protected Account CurrentAccount => this.RequestParameters?.Account;

    /// <summary>The account's balance of the balance asset (null where it holds none).</summary>
    protected CryptoAssetBalances CurrentBalance { get; private set; }

    /// <summary>The asset the order spends: the quoting currency buying, the product selling.</summary>
    protected virtual string BalanceCurrency => (this.RequestParameters?.Side == Side.Sell ? this.CurrentSymbol?.Product : this.CurrentSymbol?.QuotingCurrency)?.Id;

    public void Populate(SettingItem[] settings, OrderRequestParameters parameters)
    {
        if (this.AsyncBehavior)
            Task.Run(() => this.PopulateAction(settings, parameters));
        else
            this.PopulateAction(settings, parameters);
    }

    protected virtual void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
    {
        this.RequestParameters = requestParameters;
        this.UpdateTotalLink();
        this.Recalculate();
    }

    public void OnOrderSettingChanged(string settingName, OrderRequestParameters parameters)
    {
        this.RequestParameters = parameters;
        this.OnOrderSettingChanged(settingName);
    }

    protected virtual void OnOrderSettingChanged(string settingName)
    {
        this.UpdateTotalLink();
        this.Recalculate();
    }

    public void OnTimerTick() => this.Recalculate();

    /// <summary>Finds the balance of the balance asset again (the side, account or symbol may have changed).</summary>
    protected void UpdateTotalLink()
    {
        var asset = this.BalanceCurrency;
        this.CurrentBalance = (this.CurrentAccount as CryptoAccount)?.Balances.FirstOrDefault(b => b.AssetId == asset);
    }

    protected void Recalculate()
    {
        this.Quantity = this.GetQuantity() ?? double.NaN;
        this.Total = this.GetTotal() ?? double.NaN;
    }

    protected virtual double? GetAvailableBalance() => this.CurrentBalance?.AvailableBalance;

    protected double? GetQuantity() => this.RequestParameters?.Quantity;

    protected virtual double? GetTotal()
    {
        var price = this.GetFillPrice();
        return this.RequestParameters == null || double.IsNaN(price) ? null : this.CalculateTotal(this.RequestParameters.Quantity, price);
    }

    /// <summary>The value of a quantity at the price.</summary>
    protected virtual double CalculateTotal(double quantity, double fillPrice) => quantity * fillPrice;

    /// <summary>The quantity a total buys at the price.</summary>
    protected virtual double CalculateQuantity(double total, double fillPrice) => total / fillPrice;

    /// <summary>The price set for the calculation, else the order's limit or trigger price, else the market's side.</summary>
    protected double GetFillPrice()
    {
        var p = this.RequestParameters;
        if (!double.IsNaN(this.CurrentFillPrice))
            return this.CurrentFillPrice;
        if (!double.IsNaN(p.Price))
            return p.Price;
        if (!double.IsNaN(p.TriggerPrice))
            return p.TriggerPrice;
        return p.Side == Side.Buy ? p.Symbol?.Ask ?? double.NaN : p.Symbol?.Bid ?? double.NaN;
    }

    public virtual void Dispose()
    {
    }
}
