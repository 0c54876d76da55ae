/*
 * Holds one named template: its display name, the group it belongs to and the list of setting
 * items it applies.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Chart.ChartSessionsItems;
using TradingPlatform.BusinessLayer.StudyParameterInfo;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace Plugins.GroupTabItems;

internal class TemplateMenuItem : IChartObjectTemplate
{
    /// <summary>
    /// Only the name can be changed after construction.
    /// </summary>
    public string Name { get; set; }
    public string Group { get; private set; }
    public IList<SettingItem> Settings { get; private set; }

    /// <summary>
    /// The settings list passed in is stored as is, not copied.
    /// </summary>
    public TemplateMenuItem(string name, string group, IList<SettingItem> settings)
    {
        Name = name;
        Group = group;
        Settings = settings;
    }
}
