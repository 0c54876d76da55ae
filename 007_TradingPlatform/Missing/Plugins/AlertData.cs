namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>A row alert of a table panel: its name, whether it is on, the filter it applies and the actions it runs.</summary>
public class AlertData : ITableCustomActionContext
{
    public string ID { get; set; } = Guid.NewGuid().ToString();
    public string Name { get; set; }
    public bool Enabled { get; set; } = true;
    public bool FilterAlert { get; set; }
    public bool SearchAlert { get; set; }
    public bool IsColoringAlert { get; set; }
    public bool NeedConfirmTrading { get; set; }
    public List<ColumnBaseInformation> Columns { get; set; } = new();
    public List<ActionWrapper> Actions { get; set; } = new();
    public object CommandSender { get; set; }
}
