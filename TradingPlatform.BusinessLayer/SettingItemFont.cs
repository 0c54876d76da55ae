namespace TradingPlatform.BusinessLayer;

/// <summary>A font setting; UseGeneral: the program's general font stands in for the one set here.</summary>
public class SettingItemFont : SettingItem
{
    public bool UseGeneral { get; set; }

    public SettingItemFont()
    { }

    public SettingItemFont(string name, object value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.FontWrite;
}
