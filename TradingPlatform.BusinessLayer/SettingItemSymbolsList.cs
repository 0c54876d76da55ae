namespace TradingPlatform.BusinessLayer;

/// <summary>A setting that holds a list of symbols: its value is the list of inner settings, each valued with a Symbol.</summary>
public class SettingItemSymbolsList : SettingItemGroup
{
    public SettingItemSymbolsList()
    { }

    public SettingItemSymbolsList(string name, IList<SettingItem> items, int sortIndex = 0)
        : base(name, items, sortIndex)
    { }
}
