namespace TradingPlatform.BusinessLayer;

public partial class SettingItemObject
{
    /// <summary>A setting that holds no object yet.</summary>
    public SettingItemObject(string name)
        : this(name, null)
    {
    }
}
