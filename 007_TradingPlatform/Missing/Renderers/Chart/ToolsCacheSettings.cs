// Absent from the repository: the interfaces the chart's drawing caches carry (ToolsCache, CompositeToolsCache),
// with the members both caches have: their drawings saved to a setting and loaded from a settings holder.
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>A cache whose drawings are saved to a setting and loaded back.</summary>
public interface ISettingsSavingable
{
    SettingItem SaveDrawings(IEnumerable<IDrawing> tools);

    void LoadDrawings(SettingsHolder settingHolder);
}

/// <summary>A cache that holds the drawings' settings of several caches (the composite one).</summary>
public interface ISettingsHolder : ISettingsSavingable
{
}
