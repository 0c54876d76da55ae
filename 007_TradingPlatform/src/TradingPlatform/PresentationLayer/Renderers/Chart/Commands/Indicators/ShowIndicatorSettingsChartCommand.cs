/*
 * Opens the indicator settings plugin for one renderer by sending an application command. The
 * command carries the renderer and a window title built from the renderer name, a separator and
 * this command's caption.
 */
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;

public class ShowIndicatorSettingsChartCommand : IChartCommand
{
    private ChartIndicatorRenderer _renderer;

    public bool Visible => _renderer != null;

    public bool Enabled => _renderer != null;

    public string VisualName => Strings.SettingsCaption();

    public ShowIndicatorSettingsChartCommand(ChartIndicatorRenderer renderer)
    {
        _renderer = renderer;
    }

    public void Execute()
    {
        PluginParameters parameters = new PluginParameters().Add(Strings.IndicatorRendererKey(), _renderer).Add(Strings.TitleKey(), _renderer?.Name + Strings.TitleSeparator() + VisualName);
        // The marker is the renderer's hash code as text, so repeated opens for the same renderer
        // carry the same marker.
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Marker = _renderer.GetHashCode().ToString(),
            Name = Strings.IndicatorSettingsPluginName(),
            Parameters = parameters
        });
    }

    public void Dispose()
    {
        _renderer = null;
    }
}
