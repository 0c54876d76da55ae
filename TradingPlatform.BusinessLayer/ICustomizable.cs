namespace TradingPlatform.BusinessLayer;

/// <summary>An object whose options are read and written as a list of settings.</summary>
public interface ICustomizable
{
    IList<SettingItem> Settings { get; set; }
}
