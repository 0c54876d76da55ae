namespace TradingPlatform.BusinessLayer;

/// <summary>A titled block that settings are shown in; Key tells blocks of equal title apart.</summary>
public partial class SettingItemSeparatorGroup
{
    public string Text { get; set; }
    public int SortIndex { get; set; }
    public string Key { get; set; }

    public SettingItemSeparatorGroup(string text = "", int sortIndex = 0)
    {
        this.Text = text;
        this.SortIndex = sortIndex;
        this.Key = text;
    }

    public override string ToString() => this.Text;
}
