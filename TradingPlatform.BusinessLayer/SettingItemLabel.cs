namespace TradingPlatform.BusinessLayer;

/// <summary>A read-only line of a settings form: a caption and the text shown beside it.</summary>
public class SettingItemLabel : SettingItemString
{
    public SettingItemLabel()
    { }

    public SettingItemLabel(string name, string text, int sortIndex = 0)
        : base(name, text, sortIndex)
    { }
}
