/*
 * Adds an overlay symbol in two plugin steps. Execute opens the symbol lookup plugin with a
 * callback. When symbols come back, the first one is resolved on a background task, turned into a
 * chart overlay, and handed to the overlay settings plugin. That plugin's own callback finally
 * adds the overlay to the chart.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;

public class OpenOverlayScreenChartCommand : IChartCommand
{
    private TradingPlatform.PresentationLayer.Renderers.Chart.Chart _chart;

    public bool Visible
    {
        get
        {
            if (_chart == null || _chart is TPOChart)
            {
                return false;
            }
            return true;
        }
    }

    public bool Enabled => _chart != null;

    public string VisualName => Strings.AddOverlayCaption();

    public OpenOverlayScreenChartCommand(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart)
    {
        _chart = chart;
    }

    public void Execute()
    {
        // The chart is copied to a local before the callback is built, so the whole chain keeps
        // using this chart even after Dispose clears the field.
        TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart = _chart;
        // The lookup opens centred at the current mouse position with empty search text. Its
        // callback receives the list of selected symbols.
        PluginParameters parameters = new PluginParameters().Add(Strings.CallbackKey(), new Action<IList<Symbol>>(delegate (IList<Symbol> symbols)
        {
            OnSymbolsSelected(chart, symbols);
        })).Add(Strings.WindowPositionKey(), NativeWindowDefaultPositionType.CenterScreenByCurrentMousePosition)
            .Add(Strings.SymbolLookupTextKey(), string.Empty);
        Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
        {
            Name = Strings.SymbolLookupPluginName(),
            Parameters = parameters
        });
    }

    private static void OnSymbolsSelected(TradingPlatform.PresentationLayer.Renderers.Chart.Chart chart, IList<Symbol> symbols)
    {
        // Only the first selected symbol is used. An empty list ends the flow without opening any
        // settings.
        Symbol symbol = symbols.FirstOrDefault();
        if (symbol == null)
        {
            return;
        }
        // The symbol is fetched again from the core by its id and connection id. That fetch and
        // the overlay setup run on a task-pool thread, not on the callback's thread.
        Task.Factory.StartNew(delegate
        {
            Symbol symbol2 = Core.Instance.GetSymbol(new GetSymbolRequestParameters
            {
                SymbolId = symbol.Id
            }, symbol.ConnectionId);
            ChartOverlay chartOverlay = chart.InitializeChartOverlay(symbol2);
            // The settings plugin receives the overlay and is told not to show as a window. The
            // overlay joins the chart only when that plugin invokes this callback.
            PluginParameters parameters = new PluginParameters(Strings.ChartOverlayKey(), chartOverlay).Add(Strings.CallbackKey(), new Action(delegate
            {
                chart.AddOverlaySymbol(chartOverlay, true, false);
            })).Add(Strings.ChartOverlayKey(), chartOverlay)
                .Add(Strings.ShowAsWindowKey(), false);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = Strings.OverlaySettingsPluginName(),
                Parameters = parameters
            });
        });
    }

    public void Dispose()
    {
        _chart = null;
    }
}
