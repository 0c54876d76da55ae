namespace TradingPlatform.PresentationLayer.Plugins.CustomActions;

/// <summary>
/// A market order custom action (buy unless a subclass says sell): the readable name under which the plugin code uses
/// the market order action (Dallanix.Plugins.Obveno.CustomActions.PlaceBuyMarkerOrderCustomAction).
/// </summary>
internal class PlaceMarkerOrderCustomAction : Dallanix.Plugins.Obveno.CustomActions.PlaceBuyMarkerOrderCustomAction
{
    public PlaceMarkerOrderCustomAction(ICustomActionContext context)
        : base(context)
    { }

    protected PlaceMarkerOrderCustomAction(PlaceMarkerOrderCustomAction origin)
        : base(origin)
    { }

    public override object Clone() => new PlaceMarkerOrderCustomAction(this);

    /// <summary>The order quantity setting with that value.</summary>
    public static SettingItem CreateOrderSetting(double quantity) => CreateQuantitySetting(quantity);
}
