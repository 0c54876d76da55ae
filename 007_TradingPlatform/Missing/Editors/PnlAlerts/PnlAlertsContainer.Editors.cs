using System;
using System.Linq;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>The P/L alert editor's side of the alerts (written from SettingItemAlertsControlPnlViewController).</summary>
public partial class PnlAlertsContainer
{
    /// <summary>Called with an alert whose switch was changed outside the editor (so the editor's row follows).</summary>
    public Action<PnlAlertItem> OnAlertEnabilityChanged { get; set; }

    /// <summary>A copy holding copies of the alerts (the editor's starting rows).</summary>
    public PnlAlertsContainer Clone() => new() { PnlAlerts = PnlAlerts.Select(a => new PnlAlertItem(a)).ToList() };
}
