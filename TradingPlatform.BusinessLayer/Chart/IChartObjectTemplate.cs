namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>A saved template of a chart object's settings (a drawing tool's, a renderer's): its name, group and settings.</summary>
public interface IChartObjectTemplate
{
    string Name { get; set; }

    /// <summary>The kind of object the template belongs to (e.g. a drawing tool's type name).</summary>
    string Group { get; }

    IList<SettingItem> Settings { get; }
}
