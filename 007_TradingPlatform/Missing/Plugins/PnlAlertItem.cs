using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>A P/L alert on a symbol's positions: it fires when the position's P/L crosses TargetValue (a positive
/// target upwards, a negative one downwards).</summary>
public partial class PnlAlertItem : ITriggerItem
{
    public Symbol Symbol { get; set; }

    public bool IsChecked { get; set; }

    public double TargetValue { get; set; }
}
