using System;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>The time-in-trade editor's side of the alerts (written from SettingItemTimeInTradeViewController).</summary>
public partial class TimeInTradeContainer
{
    /// <summary>Called with an alert whose switch was changed outside the editor (so the editor's row follows).</summary>
    public Action<TimeInTradeItem> OnItemEnabilityChanged { get; set; }

    /// <summary>A copy holding copies of the alerts (the editor's starting rows).</summary>
    public TimeInTradeContainer Clone() => new() { TimeInTradeItems = TimeInTradeItems.Select(a => new TimeInTradeItem(a)).ToList() };
}
