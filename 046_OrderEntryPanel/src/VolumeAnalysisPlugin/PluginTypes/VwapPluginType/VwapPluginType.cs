/*
 * Backs the VWAP quick-settings window. The constructor builds a settings button and one
 * quick-settings controller per VWAP renderer, all on the same browser control. A visibility
 * change from any controller becomes a SetVwapVisibilityChartCommand on the chart, and the
 * settings button opens the full volume-analysis settings. Populate makes the window visible, and
 * Dispose releases the controllers and the button.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;

namespace VolumeAnalysisPlugin.PluginTypes.VwapPluginType;

public class VwapPluginType : IPluginType
{
    private IHTMLNativeControl browser;
    private readonly Chart chart;
    private ButtonViewController settingsButtonController;
    private IList<VWAPQuickSettingsItemTemplateController> vwapControllersCache;
    private readonly IList<ChartVwapRenderer> renderers;

    public SymbolVolumeType SymbolVolumeType { get; set; }

    public VwapPluginType(ChartVwapRenderer[] renderers, IHTMLNativeControl browser, Chart chart)
    {
        vwapControllersCache = new List<VWAPQuickSettingsItemTemplateController>();
        // ToList copies the incoming array into the list that both the click handler and the
        // controller loop read.
        this.renderers = renderers.ToList();

        this.browser = browser;
        this.chart = chart;

        settingsButtonController = new ButtonViewController(this.browser, ID.SETTINGS);
        settingsButtonController.Initialize();
        settingsButtonController.Populate();

        settingsButtonController.Click += (obj, ev1) =>
        {
            // With an empty renderer array the click does nothing; otherwise settings open under
            // the first renderer's localized name only.
            if (this.renderers.Count > 0)
            {
                this.chart.CommandProcessor.ExecuteCommand(new OpenVolumeAnalysisSettingsChartCommand(this.chart, this.renderers[0].LocalizedRendererName));
            }
        };

        foreach (var renderer in this.renderers)
        {
            // Every controller gets the same "VWAP:parent" identifier and its own renderer.
            VWAPQuickSettingsItemTemplateController controller = new(this.browser, renderer, "VWAP:parent");
            controller.OnVIsibilityChanged += Controller_OnVIsibilityChanged;

            controller.Initialize();
            controller.Populate();

            this.vwapControllersCache.Add(controller);
        }
    }

    public void Populate()
    {
        this.browser.UpdateHtml(ID.WINDOW, HtmlAction.Visible, "true");
    }

    public void Dispose()
    {
        foreach (var controller in this.vwapControllersCache)
        {
            controller?.Dispose();
        }

        // Clearing the cache means a second Dispose call finds no controllers to dispose again.
        this.vwapControllersCache.Clear();

        this.settingsButtonController?.Dispose();
    }

    private void Controller_OnVIsibilityChanged(VWAPChartActionDetails details)
    {
        // The index and visibility come from the event details, so the chart command targets the
        // VWAP matching the controller that raised it.
        this.chart.CommandProcessor.ExecuteCommand(new SetVwapVisibilityChartCommand(this.chart, details.Index, details.Visibility));
    }
}
