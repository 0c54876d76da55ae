namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A crypto vendor's balance calculator of an order form (the vendor's own derives from it): on the multi-asset
/// calculator's figures it writes what it works out into the form's settings ("Quantity", "Total", with a stop loss
/// "Risk" and "Risk percent"), and hands a change of "Balance percent" or of the side to the vendor's calculator.
/// </summary>
public class CryptoBalanceCalculator : MultiAssetBalanceCalculator
{
    protected const string QUANTITY_NAME = "Quantity";
    private const string TOTAL_NAME = "Total", RISK_NAME = "Risk", RISK_PERCENT_NAME = "Risk percent", PERCENT_NAME = "Balance percent";

    private SettingItem[] settings;
    private Side? side;
    private double? risk;

    /// <summary>The form shows quantities in lots (then the quantity has no asset dimension).</summary>
    public bool DisplayQuantityInLots { get; set; }

    /// <summary>The price set for the calculation (null: the order's or the market's).</summary>
    public new double? CurrentFillPrice
    {
        get => double.IsNaN(base.CurrentFillPrice) ? null : base.CurrentFillPrice;
        set => base.CurrentFillPrice = value ?? double.NaN;
    }

    /// <summary>The asset the total is in (null: none named).</summary>
    protected virtual Asset GetTotalAsset() => null;

    protected override void PopulateAction(SettingItem[] orderSettings, OrderRequestParameters requestParameters)
    {
        this.settings = orderSettings;
        this.side = requestParameters?.Side;
        base.PopulateAction(orderSettings, requestParameters);
    }

    protected override void OnOrderSettingChanged(string settingName)
    {
        var side = this.RequestParameters?.Side;
        if (side != this.side)
        {
            this.side = side;
            this.OnSideChanged();
        }
        else if (settingName == PERCENT_NAME)
            this.OnPercentChanged();
        else
            base.OnOrderSettingChanged(settingName);
    }

    /// <summary>The form's balance percent changed.</summary>
    protected virtual void OnPercentChanged() { }

    protected virtual void OnSideChanged() => base.OnOrderSettingChanged(null);

    /// <summary>The step of the balance percent slider, in hundredths of a percent.</summary>
    protected virtual ulong CalculateSliderStep() => 0;

    /// <summary>The text of the balance link beside the total.</summary>
    protected virtual string GetTotalLinkText() => this.CurrentBalance?.Asset?.FormatPriceWithCurrency(this.CurrentBalance.AvailableBalance, true);

    /// <summary>The balance link was clicked.</summary>
    protected virtual void OnLinkAction(object obj) { }

    /// <summary>Names the total's asset as the form's total dimension.</summary>
    protected void PopulateTotal()
    {
        if (this.settings?.GetItemByName(TOTAL_NAME) is SettingItemDouble total && this.GetTotalAsset() is Asset asset)
            total.Dimension = asset.Name;
    }

    protected double? GetSliderPercent() => this.settings?.GetItemByName(PERCENT_NAME)?.Value is IConvertible value ? value.ToDouble(null) : null;

    /// <summary>Sets the quantity a total buys at the fill price (its total follows).</summary>
    protected void UpdateQuantity(double? total, SettingItemValueChangingReason reason = SettingItemValueChangingReason.FromModel)
    {
        if (total is double value && this.RequestParameters != null && this.GetFillPrice() is var price && !double.IsNaN(price))
            this.SetQuantity(this.CalculateQuantity(value, price), reason);
    }

    /// <summary>Sets the total of a quantity at the fill price (the order takes that quantity).</summary>
    protected void UpdateTotal(double? quantity, SettingItemValueChangingReason reason = SettingItemValueChangingReason.FromModel)
    {
        if (quantity is double value)
            this.SetQuantity(value, reason);
    }

    /// <summary>The loss of a quantity at the order's stop loss: its total at the fill price less at the stop.</summary>
    protected void UpdateRisk(double? quantity)
    {
        var stop = this.RequestParameters?.StopLoss;
        this.risk = quantity is double q && stop?.PriceMeasurement == PriceMeasurement.Absolute
            ? Math.Abs(this.CalculateTotal(q, this.GetFillPrice()) - this.CalculateTotal(q, stop.Price))
            : null;
        this.SetValue(RISK_NAME, this.risk, SettingItemValueChangingReason.FromModel);
    }

    protected double? GetRisk() => this.risk;

    /// <summary>Sets the risk as a percent of the available balance.</summary>
    protected void UpdateRiskPercent(double? risk) => this.SetValue(RISK_PERCENT_NAME, risk * 100 / this.GetAvailableBalance(), SettingItemValueChangingReason.FromModel);

    private void SetQuantity(double quantity, SettingItemValueChangingReason reason)
    {
        if (this.RequestParameters == null)
            return;
        this.RequestParameters.Quantity = quantity;
        this.Recalculate();
        this.SetValue(QUANTITY_NAME, quantity, reason);
        this.SetValue(TOTAL_NAME, this.Total, reason);
    }

    private void SetValue(string name, double? value, SettingItemValueChangingReason reason)
    {
        if (value is double v && this.settings?.GetItemByName(name) is SettingItem item)
            item.InvokeActionWithReason(reason, () => item.Value = v);
    }

    protected virtual void DisposeAction() => base.Dispose();

    public override void Dispose() => this.DisposeAction();
}
