/*
 * Opens the overlay settings plugin as a window for an existing overlay, with a callback that adds
 * the overlay to its chart. The marker joins the chart id and the symbol name, so one chart and
 * symbol pair always sends the same marker.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

public class ShowOverlaySettingsChartCommand : IChartCommand
{
    private ChartOverlay _overlay;

    public bool Visible => _overlay != null;

    public bool Enabled => _overlay != null;

    public string VisualName => Strings.SettingsCaption();

    public ShowOverlaySettingsChartCommand(ChartOverlay overlay)
    {
        _overlay = overlay;
    }

    public void Execute()
    {
        ChartOverlay overlay = _overlay;
        PluginParameters parameters = new PluginParameters(Strings.ChartOverlayKey(), _overlay).Add(Strings.CallbackKey(), new Action(() => AddOverlaySymbol(overlay))).Add(Strings.ShowAsWindowKey(), true);
        // A null part adds nothing to the concatenation, so a missing chart or symbol still leaves
        // a marker built from the other part.
        string marker = _overlay?.Chart?.ChartID + _overlay?.Symbol?.Name;
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = Strings.OverlaySettingsPluginName(),
            Parameters = parameters,
            Marker = marker
        });
    }

    private void AddOverlaySymbol(ChartOverlay overlay)
    {
        // The overlay captured by Execute is added, so the callback still works after Dispose.
        overlay.Chart.AddOverlaySymbol(overlay, true, false);
    }

    public void Dispose()
    {
        _overlay = null;
    }
}
