namespace TradingPlatform.BusinessLayer;

/// <summary>A setting whose value (a text) is chosen from a list of texts.</summary>
public class SettingItemSelector : SettingItemString
{
    public IList<string> Items { get; set; } = new List<string>();

    public SettingItemSelector()
    { }

    public SettingItemSelector(string name, string value, IEnumerable<string> items, int sortIndex = 0)
        : base(name, value, sortIndex)
    {
        this.Items = items?.ToList() ?? new List<string>();
    }
}
