namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>The user's P/L alerts, as the application settings keep them ("pnlAlerts").</summary>
public partial class PnlAlertsContainer
{
    public List<PnlAlertItem> PnlAlerts { get; set; } = new();
}
