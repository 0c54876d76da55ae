namespace TradingPlatform.BusinessLayer;

/// <summary>A setting whose value is an order request (a saved order for a hotkey or an alert action).</summary>
public class SettingItemOrderRequestParameters : SettingItem
{
    public SettingItemOrderRequestParameters()
    { }

    public SettingItemOrderRequestParameters(string name, OrderRequestParameters value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    protected override bool IsValueTypeValid(object value) => value is null or OrderRequestParameters;
}
