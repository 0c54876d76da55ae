using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>Raised for each alert for the user (the host shows it, plays its sound, forwards it to messengers).</summary>
    public event Action<Alert> OnAlert;

    /// <summary>Raises an alert for the user (kept in the application's log too).</summary>
    public void Alert(Alert alert)
    {
        if (alert == null)
            return;
        this.Loggers.Log($"Alert {alert.Name}: {alert.Text}", LoggingLevel.Info);
        this.OnAlert?.Invoke(alert);
    }

    /// <summary>Raises an alert with its text, symbol and connection; the confirmation, where given, is what the user confirms.</summary>
    public void Alert(string text, string symbolName, string connectionName, Action confirmation)
        => this.Alert(new Alert { Name = text, Text = text, SymbolName = symbolName, ConnectionName = connectionName, Confirmation = confirmation });

    /// <summary>Shows the user a notice of the information kind.</summary>
    public void PushDealTicket(string header, string text) => this.PushDealTicket(header, text, DealTicketType.Info);
}
