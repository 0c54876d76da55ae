/*
 * Builds the power-trades panel in the plugin's html. It shows the window, clears the list
 * element, and adds one item controller per entry in ItemsSettings. It also wires a settings
 * button that opens the volume-analysis settings named after the first item. Each item's
 * visibility change is passed to the chart as a SetPowerTradesVisibilityChartCommand carrying the
 * item index. Dispose uses the button created in Populate, so Populate must run first.
 */
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;

namespace VolumeAnalysisPlugin.PluginTypes.PowerTradesPluginType;

internal sealed class PowerTradesPluginType : IPluginType
{
    private const string POWER_TRADES_LIST = "powerTrades_list";

    private readonly IHTMLNativeControl browser;
    private readonly Chart chart;
    private ButtonViewController settingsButtonController;

    /// <summary>
    /// Holds the item controllers created by Populate. Populate appends without emptying the list,
    /// so a second call keeps the old controllers alongside the new ones.
    /// </summary>
    private readonly IList<PowerTradesItemTemplateController> powerTradesControllersCache;
    private readonly IPowerTradesRendererSettingsSet powerTradesSettings;

    public SymbolVolumeType SymbolVolumeType { get; set; }

    public PowerTradesPluginType(IPowerTradesRendererSettingsSet settings, IHTMLNativeControl browser, Chart chart)
    {
        powerTradesSettings = settings;
        this.browser = browser;
        this.chart = chart;
        powerTradesControllersCache = new List<PowerTradesItemTemplateController>();
    }

    private void Controller_OnVIsibilityChanged(int index)
    {
        chart.CommandProcessor.ExecuteCommand(new SetPowerTradesVisibilityChartCommand(chart, index));
    }

    public void Populate()
    {
        browser.UpdateHtml(ID.WINDOW, HtmlAction.ToggleClassByBool, "true");
                
        // Empties the list element in the page before the items are added again.
        browser.UpdateHtml(POWER_TRADES_LIST, HtmlAction.Clear, string.Empty);

        foreach (var renderSettings in powerTradesSettings.ItemsSettings)
        {
            this.powerTradesControllersCache.Add(PopulatePowerTradePluginTypeItem(renderSettings, browser));
        }

        settingsButtonController = new ButtonViewController(browser, ID.SETTINGS);

        settingsButtonController.Initialize();
        settingsButtonController.Populate();
                
        settingsButtonController.Click += (obj, ev1) =>
        {
            // With no items, a click does nothing. With items, the settings always open for the
            // first item's name.
            if (powerTradesSettings.ItemsSettings.Count > 0)
            {
                chart.CommandProcessor.ExecuteCommand(
                    new OpenVolumeAnalysisSettingsChartCommand(chart, powerTradesSettings.ItemsSettings[0].Name));
            }
        };
    }

    public void Dispose()
    {
        settingsButtonController.Dispose();
        powerTradesControllersCache.Clear();
    }

    /// <summary>
    /// Adds the item under the list element. The visibility handler is attached before Initialize
    /// and Populate, so any change those raise also reaches the chart.
    /// </summary>
    private PowerTradesItemTemplateController PopulatePowerTradePluginTypeItem(
        PowerTradesRendererItemSettings renderSettings, IHTMLNativeControl plugin)
    {
        var controller = new PowerTradesItemTemplateController(renderSettings, plugin, POWER_TRADES_LIST);
                
        controller.OnVisibilityChanged += Controller_OnVIsibilityChanged;

        controller.Initialize();
        controller.Populate();

        return controller;
    }
}
