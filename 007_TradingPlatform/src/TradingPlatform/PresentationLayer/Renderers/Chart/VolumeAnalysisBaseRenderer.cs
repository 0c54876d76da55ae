/*
 * The base for chart renderers driven by volume analysis. It keeps the chart, exposes the symbol's
 * volume type (the default when the chart or symbol is missing), and offers one on/off switch as
 * its settings. Assigning Settings passes that switch's value to OnVisibleChange.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System.Collections.Generic;
using AdditionalRenderers;
using BusinessLayer;

public abstract class VolumeAnalysisBaseRenderer : ChartBaseRenderer
{
    protected Chart chart;

    public override IList<SettingItem> Settings
    {
        // Each get builds a new list, so editing the list changes nothing until it is assigned
        // back.
        get => new List<SettingItem>()
        {
            new SettingItemBooleanSwitcher(g.qf.낭냼(), Visible) { Text = loc._(g.qf.냶낦(), null, g.qf.낙냚()) }
        };
        set
        {
            var settings = new SettingsHolder(value);
            if (settings.TryGetValue(g.qf.낭냼(), out var val))
            {
                this.OnVisibleChange((bool)val.Value);
            }
        }
    }

    public SymbolVolumeType SymbolVolumeType => chart?.Model.Symbol?.VolumeType ?? default(SymbolVolumeType);

    public VolumeAnalysisBaseRenderer(Chart chart)
    {
        this.chart = chart;
    }

    internal abstract void OnVisibleChange(bool visible);
}
