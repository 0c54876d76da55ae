namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>A chart object whose settings can be saved as named templates and applied, renamed and removed again.</summary>
public interface ISaveAsTemplate
{
    void SaveAsTemplate();
    IChartObjectTemplate[] AvailableTemplates { get; }
    void ApplyTemplate(IChartObjectTemplate template);
    void RenameTemplate(IChartObjectTemplate template);
    void RemoveTemplate(IChartObjectTemplate template);
}
