namespace TradingPlatform.BusinessLayer.Serialization;

/// <summary>Element names of saved settings.</summary>
public static class Constants
{
    public const string SettingItemType = "SettingItemType";
    public const string SettingItem = "SettingItem";
    public const string Name = "Name";
    public const string Text = "Text";
    public const string SortIndex = "SortIndex";
    public const string Value = "Value";
}
