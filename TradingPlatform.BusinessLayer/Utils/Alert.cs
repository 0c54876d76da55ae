namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>An alert for the user (from an alert's action, a strategy...): its name, text, symbol and connection.</summary>
public partial class Alert
{
    public string Name { get; set; }
    public string Text { get; set; }
    public string SymbolName { get; set; }
    public string ConnectionName { get; set; }
    public DateTime DateTime { get; set; } = DateTime.UtcNow;
    public bool PlaySound { get; set; }
    public string SoundPath { get; set; }

    /// <summary>Whether showing it opens the alerts log.</summary>
    public bool AutoOpenAlertsLog { get; set; }

    /// <summary>What the user confirms (e.g. sending an order), where the alert asks; null: nothing to confirm.</summary>
    public Action Confirmation { get; set; }

    public override string ToString() => $"{this.Name}: {this.Text}";
}
