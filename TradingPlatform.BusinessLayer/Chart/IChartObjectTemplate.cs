namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>A saved template of a chart object's settings (a drawing's, an indicator's), listed by name.</summary>
public interface IChartObjectTemplate
{
    string Name { get; }
    string Group { get; }
    IList<SettingItem> Settings { get; }
}
