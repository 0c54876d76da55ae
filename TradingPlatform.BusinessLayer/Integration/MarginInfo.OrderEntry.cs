namespace TradingPlatform.BusinessLayer.Integration;

public partial class MarginInfo
{
    /// <summary>The lines the order entry shows (its name for Items).</summary>
    public SettingItem[] Parameters => this.Items;
}
