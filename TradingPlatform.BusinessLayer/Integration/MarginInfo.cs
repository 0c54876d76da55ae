namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The margin an order would take, as the vendor describes it: lines of caption and value.</summary>
public partial class MarginInfo
{
    public SettingItem[] Items { get; }

    public MarginInfo(SettingItem[] items)
    {
        this.Items = items ?? Array.Empty<SettingItem>();
    }
}
