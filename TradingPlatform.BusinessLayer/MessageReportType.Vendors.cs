namespace TradingPlatform.BusinessLayer;

/// <summary>A report a vendor offers: its id, name and parameters; in a request, Settings holds the values chosen.</summary>
public partial class MessageReportType
{
    public int Id { get; set; }

    public string Name { get; set; }

    public IList<SettingItem> Parameters { get; set; } = new List<SettingItem>();

    public IList<SettingItem> Settings
    {
        get => this.Parameters;
        set => this.Parameters = value;
    }
}
