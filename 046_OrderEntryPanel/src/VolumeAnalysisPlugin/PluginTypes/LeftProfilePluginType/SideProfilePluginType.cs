/*
 * Builds and drives the HTML settings panel for a left or right side volume profile on a chart.
 * Populate creates view controllers for visibility, a settings button, one row per renderer range
 * item, the data source, and the optional value area and POC controls. It wires their change
 * events to handlers that write straight back to the renderer or its settings. Visibility is
 * tracked locally and toggled by running the supplied chart command. The range controllers are
 * kept so that a data source change can switch their color mode.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;

namespace VolumeAnalysisPlugin.PluginTypes.LeftProfilePluginType
{
    internal sealed class SideProfilePluginType : IPluginType
    {
        /// <summary>
        /// Renderer whose items, field, value area view and settings the panel reads during
        /// Populate and writes on each user change.
        /// </summary>
        private readonly ChartSideProfileRenderer renderer;
        private readonly IHTMLNativeControl browser;
        private readonly Chart chart;
        /// <summary>
        /// Command run through the chart's processor whenever visibility actually changes; if it is
        /// ICheckable, its IsActive state seeds the checkbox.
        /// </summary>
        private readonly IChartCommand chartCommand;
        private bool isVisible;

        private CheckBoxViewController visibleCheckBox;
        private DropDownViewController dataSourceSelector;
        private DropDownViewController valueAreaViewSelector;
        /// <summary>
        /// Filled by Populate with one controller per renderer item, so
        /// DataSourceSelector_ValueChanged can recolor every range row.
        /// </summary>
        private readonly List<RangeItemViewController> rangeControllers;
        private ButtonViewController settingsButtonController;
        private CheckBoxViewController showPocController;
        private CheckBoxViewController showVAController;
        private IPlugin ownerPlugin;

        /// <summary>
        /// The setter runs the chart command only on a real change, so writing false twice in a row
        /// after a true executes the command once.
        /// </summary>
        private bool IsVisible
        {
            get => isVisible;
            set
            {
                if (isVisible != value)
                {
                    isVisible = value;
                    chart.CommandProcessor.ExecuteCommand(chartCommand);
                }
            }
        }

        /// <summary>
        /// Picks the localized wording of the data source labels. It is read only when Populate
        /// builds that list, so it must be set beforehand to take effect.
        /// </summary>
        public SymbolVolumeType SymbolVolumeType { get; set; } = SymbolVolumeType.BaseVolume;

        public SideProfilePluginType(ChartSideProfileRenderer parameter, IHTMLNativeControl browser, Chart chart, IChartCommand chartCommand, IPlugin ownerPlugin)
        {
            renderer = parameter;
            this.browser = browser;
            this.chart = chart;
            this.chartCommand = chartCommand;
            rangeControllers = new List<RangeItemViewController>();
            this.ownerPlugin = ownerPlugin;
        }
		
        public void Populate()
        {
            // Chosen from the renderer's runtime type: a left-profile renderer yields "Left
            // profile" and any other renderer "Right profile". The click handler below captures it
            // for the settings command.
            var sideProfileName = renderer is ChartLeftProfileRenderer ? "Left profile" : "Right profile";
            browser.UpdateHtml(ID.WINDOW, HtmlAction.Visible, "true");
            settingsButtonController = new ButtonViewController(browser, ID.SETTINGS);
            settingsButtonController.Initialize();
            settingsButtonController.Populate();
            settingsButtonController.Click += (_, _) =>
            {
                chart.CommandProcessor.ExecuteCommand(new OpenVolumeAnalysisSettingsChartCommand(chart, sideProfileName));
            };
            visibleCheckBox = new CheckBoxViewController(browser, ID.VISIBLE);
            visibleCheckBox.Initialize();
            visibleCheckBox.Populate();
            visibleCheckBox.ValueChanged += Visible_ValueChanged;
            if (chartCommand is ICheckable checkable)
            {
                // Writes the backing field, not the property, so syncing with the command's
                // current state does not execute the command again.
                isVisible = checkable.IsActive;
            }
            visibleCheckBox.Checked = IsVisible;
            visibleCheckBox.Label = "Visible";
            foreach (var item in renderer.Items)
            {
                // Custom range items get the specialised controller, and all rows share the
                // "sideProfile:parent" container id.
                var controller = item is ChartSideProfileRendererChartCustomRangeItem
                    ? new CustomRangeItemViewController(browser, item, "sideProfile:parent")
                    : new RangeItemViewController(browser, item, "sideProfile:parent");
                controller.OwnerPlugin = ownerPlugin;
                controller.Initialize();
                controller.Populate();
                rangeControllers.Add(controller);
            }

            dataSourceSelector = new DropDownViewController(browser, "sideProfile:" + ID.DATASOURCE);
            dataSourceSelector.Initialize();
            dataSourceSelector.Populate();
            dataSourceSelector.ValueChanged += DataSourceSelector_ValueChanged;
            // Items are assigned before SetValue so the renderer's current field can be matched
            // against the list.
            dataSourceSelector.Items = GetDataSourceItems();
            dataSourceSelector.Label = "Data source".loc();
            dataSourceSelector.SetValue(renderer.Field);
            // Each optional control below is created only when the renderer exposes a setting with
            // that name and type. Otherwise its field stays null.
            if (renderer.Settings.GetItemByName("ShowValueAreaView") is SettingItemBoolean showVaItem)
            {
                showVAController = new CheckBoxViewController(browser, ID.SHOW_VA);
                showVAController.Initialize();
                showVAController.Checked = (bool)showVaItem.Value;
                showVAController.ValueChanged += ShowVAController_ValueChanged;
                showVAController.Label = "Show VA".loc();
                showVAController.Populate();
            }

            if (renderer.Settings.GetItemByName("ValueAreaView") is SettingItemSelectorLocalized vaItem)
            {
                valueAreaViewSelector = new DropDownViewController(browser, ID.VA_VIEW);
                valueAreaViewSelector.Initialize();
                valueAreaViewSelector.Populate();
                // Copies the setting's own localized options and keeps each option value as the
                // combo value.
                valueAreaViewSelector.Items = [.. vaItem.Items.Select(s => new ComboItem(s.Text, (System.IComparable)s.Value))];
                valueAreaViewSelector.Label = "Value area view".loc();
                valueAreaViewSelector.SetValue((int)renderer.ValueAreaView);
                valueAreaViewSelector.ValueChanged += ValueAreaViewSelector_ValueChanged;
            }
			
            if (renderer.Settings.GetItemByName("HighlightMaxValue") is SettingItemBoolean showPocItem)
            {
                showPocController = new CheckBoxViewController(browser, ID.SHOW_POC);
                showPocController.Initialize();
                showPocController.Checked = (bool)showPocItem.Value;
                showPocController.ValueChanged += ShowPocController_ValueChanged;
                showPocController.Label = "Show POC".loc();
                showPocController.Populate();
            }
        }

        /// <summary>
        /// Detaches the visibility handler before disposing the checkbox, so the disposed control
        /// no longer calls back into this object.
        /// </summary>
        public void Dispose()
        {
            visibleCheckBox.ValueChanged -= Visible_ValueChanged;
            visibleCheckBox.Dispose();
        }

        /// <summary>
        /// Updates the setting item in place, then assigns a one-element collection holding it,
        /// which hands just this change to the renderer.
        /// </summary>
        private void ShowPocController_ValueChanged(ViewController viewController)
        {
            if (renderer.Settings.GetItemByName("HighlightMaxValue") is SettingItemBoolean showPocItem)
            {
                showPocItem.Value = showPocController.Checked;
                renderer.Settings = [showPocItem];
            }
        }

        private void ShowVAController_ValueChanged(ViewController viewController)
        {
            // The null-conditional lookup tolerates a renderer without settings, and in that case
            // nothing changes.
            if (renderer.Settings?.GetItemByName("ShowValueAreaView") is SettingItemBoolean showVaItem)
            {
                showVaItem.Value = showVAController.Checked;
                renderer.Settings = [showVaItem];
            }
        }
		
        /// <summary>
        /// Switches every range row to two-color mode for fields in the delta group and to
        /// one-color mode otherwise. It then rebuilds and relocalizes each row's color controls.
        /// </summary>
        private void DataSourceSelector_ValueChanged(ViewController viewController)
        {
            var field = (VolumeAnalysisField)dataSourceSelector.SelectedItem.Value;
            renderer.Field = field;

            foreach (var rangeController in rangeControllers)
            {
                if (VolumeProfileUtils.DeltaGroup.Contains(field))
                {
                    rangeController.UseTwoColorsMode();
                }
                else
                {
                    rangeController.UseOneColorMode();
                }

                rangeController.PopulateColorControllers();
                rangeController.Localize();
            }
        }

        private void ValueAreaViewSelector_ValueChanged(ViewController viewController)
        {
            // Guards against a selector that was never created or an empty selection before
            // casting the value.
            if (valueAreaViewSelector?.SelectedItem != null)
            {
                renderer.ValueAreaView = (VolumeProfileValueAreaView)valueAreaViewSelector.SelectedItem.Value;
            }
        }

        private void Visible_ValueChanged(ViewController viewController)
        {
            IsVisible = visibleCheckBox.Checked;
        }

        /// <summary>
        /// Builds one combo item per field type, in the order the utility returns them. Each item
        /// is labeled for the current SymbolVolumeType and carries the field itself as its value.
        /// </summary>
        private List<ComboItem> GetDataSourceItems()
        {
            var list = new List<ComboItem>();
            var types = VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(false);

            for (var i = 0; i < types.Length; i++)
            {
                list.Add(new ComboItem(VolumeProfileUtils.GetLocalized(types[i], SymbolVolumeType), types[i]));
            }

            return list;
        }
    }
}
