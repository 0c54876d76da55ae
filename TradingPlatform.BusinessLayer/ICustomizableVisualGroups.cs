namespace TradingPlatform.BusinessLayer;

/// <summary>A customizable object whose settings screen shows them on tabs (visual groups).</summary>
public interface ICustomizableVisualGroups
{
    void ProcessSettingsVisualGroups(IList<SettingItem> settings);
}
