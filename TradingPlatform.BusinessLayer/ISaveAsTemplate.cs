using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.BusinessLayer;

/// <summary>Settings that can be saved as a named template and set again from one (the settings screen's template menu).</summary>
public interface ISaveAsTemplate
{
    IChartObjectTemplate[] AvailableTemplates { get; }
    void SaveAsTemplate();
    void ApplyTemplate(IChartObjectTemplate template);
    void RenameTemplate(IChartObjectTemplate template);
    void RemoveTemplate(IChartObjectTemplate template);

    /// <summary>The settings saved as a template (the template managers read them); an object that names none gives its
    /// current settings.</summary>
    System.Collections.Generic.IList<SettingItem> DefaultSetting => (this as ICustomizable)?.Settings;
}
