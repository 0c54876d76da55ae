using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>A user alert on a symbol's positions that fires once until it is re-armed (P/L target, time in trade).</summary>
public interface ITriggerItem
{
    Symbol Symbol { get; set; }

    bool IsChecked { get; set; }
}
