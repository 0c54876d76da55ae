namespace TradingPlatform.BusinessLayer;

/// <summary>A file path setting: the file dialog's filter and first folder; it may carry a check box (WithCheckBox/Checked).</summary>
public class SettingItemFile : SettingItem
{
    public string Filter { get; set; }
    public string DefaultFolder { get; set; }
    public bool WithCheckBox { get; set; }
    public bool Checked { get; set; }

    public SettingItemFile()
    { }

    public SettingItemFile(string name, string value, string filter = null, int sortIndex = 0)
        : base(name, value, sortIndex)
    {
        this.Filter = filter;
    }

    public override SettingItemType Type => SettingItemType.FileLookup;

    protected override bool IsValueTypeValid(object value) => value is null or string;
}
