namespace TradingPlatform.BusinessLayer;

/// <summary>A text setting edited in a several-line box (046's order entry quick buttons: one row of buttons a line).</summary>
public class SettingItemTextArea : SettingItemString
{
    public SettingItemTextArea()
    { }

    public SettingItemTextArea(string name, string value = default, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }
}
