namespace TradingPlatform.BusinessLayer;

/// <summary>A connection the user can make: a name, the vendor that serves it and its settings.</summary>
public partial class ConnectionInfo
{
    public string Id { get; set; } = Guid.NewGuid().ToString("N");
    public string Name { get; set; }
    public string VendorName { get; set; }
    public IList<SettingItem> Settings { get; set; }

    /// <summary>A connection the program makes for itself (a backtest's replay), not listed to the user.</summary>
    public bool IsTechnical { get; set; }

    /// <summary>Process the vendor's messages on the thread that pushes them, in order, instead of through a queue.</summary>
    public bool SyncMsgProcessing { get; set; }

    public override string ToString() => this.Name;
}
