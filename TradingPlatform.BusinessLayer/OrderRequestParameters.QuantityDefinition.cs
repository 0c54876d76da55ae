namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderRequestParameters
{
    /// <summary>The name of the order-entry setting the user defined the order's size by (quantity or total).</summary>
    public string QuantityDefinitionSettingName { get; set; }

    /// <summary>The order's size in the quote asset, when the user defined it by total.</summary>
    public double Total { get; set; } = double.NaN;
}
