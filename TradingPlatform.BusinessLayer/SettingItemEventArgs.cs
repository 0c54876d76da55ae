namespace TradingPlatform.BusinessLayer;

public delegate void SettingItemEventHandler(SettingItem sender, SettingItemEventArgs e);

/// <summary>A setting changed beyond its value (its items, limits or look): its editor redraws.</summary>
public class SettingItemEventArgs : EventArgs
{
    public SettingItem Item { get; }

    public SettingItemEventArgs(SettingItem item)
    {
        this.Item = item;
    }
}
