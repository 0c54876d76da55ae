/*
 * Builds the step profile panel in an HTML browser view. Populate marks the window element and
 * clears the shared list element. It then creates one initialized and populated item per renderer;
 * each item writes into that same list and sends commands through the chart's command processor. A
 * settings button opens the volume analysis settings for the first renderer. Dispose releases the
 * button and every item built, so Populate must have run first.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;

namespace VolumeAnalysisPlugin.PluginTypes.StepProfilePluginType
{
    internal sealed class StepProfilesPluginType : IPluginType
    {
        #region Fields

        /// <summary>
        /// Element id of the list that Populate clears and that every step profile item is given as
        /// its container.
        /// </summary>
        private const string STEP_PROFILE_LIST = "stepProfile_list";
        /// <summary>
        /// Items created by Populate; Dispose disposes them and then empties the list.
        /// </summary>
        private readonly IList<StepProfilePluginTypeItem> stepProfiles;
        private readonly IList<ChartStepProfileRenderer> renderers;
        private ButtonViewController settingsButtonController;
        private readonly IHTMLNativeControl browser;
        private readonly Chart chart;

        #endregion

        #region Properties

        public SymbolVolumeType SymbolVolumeType { get; set; } = default;

        #endregion

        #region Constructor

        public StepProfilesPluginType(ChartStepProfileRenderer[] renderers, IHTMLNativeControl browser, Chart chart)
        {
            // Copies the array into a list, so later changes to the caller's array don't reach
            // this panel.
            this.renderers = renderers.ToList();
            this.browser = browser;
            this.chart = chart;
            this.stepProfiles = new List<StepProfilePluginTypeItem>();
        }

        #endregion

        #region Methods

        public void Populate()
        {
            this.browser.UpdateHtml(ID.WINDOW, HtmlAction.ADD_CLASS, "true");

            this.browser.UpdateHtml(STEP_PROFILE_LIST, HtmlAction.CLEAR, string.Empty);

            foreach (var renderer in renderers)
            {
                // SymbolVolumeType is read here, so it must be set before Populate for the items
                // to get it.
                this.stepProfiles.Add(PopulateStepProfilePluginTypeItem(renderer, this.browser, this.chart.CommandProcessor, this.SymbolVolumeType));
            }

            this.settingsButtonController = new ButtonViewController(this.browser, ID.SETTINGS);
            this.settingsButtonController.Initialize();
            this.settingsButtonController.Populate();

            this.settingsButtonController.Click += (obj, ev1) =>
            {
                // With no renderers there is no name to pass, so the click does nothing.
                if (this.renderers.Count > 0)
                {
                    this.chart.CommandProcessor.ExecuteCommand(new OpenVolumeAnalysisSettingsChartCommand(this.chart, this.renderers[0].LocalizedRendererName));
                }
            };
        }

        public void Dispose()
        {
            this.settingsButtonController.Dispose();

            foreach (var stepProfile in this.stepProfiles)
            {
                stepProfile.Dispose();
            }

            this.stepProfiles.Clear();
        }

        private StepProfilePluginTypeItem PopulateStepProfilePluginTypeItem(ChartStepProfileRenderer renderer, IHTMLNativeControl browser, IChartCommandProcessor commandProcessor, SymbolVolumeType symbolVolumeType)
        {
            var item = new StepProfilePluginTypeItem(renderer, browser, commandProcessor, symbolVolumeType, STEP_PROFILE_LIST);
            item.Initialize();
            item.Populate();

            return item;
        }

        #endregion
    }
}
