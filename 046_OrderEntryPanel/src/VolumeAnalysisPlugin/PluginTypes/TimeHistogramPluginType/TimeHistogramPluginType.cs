/*
 * Wires the time histogram panel in an HTML browser view to a chart's histogram renderer. Populate
 * creates a settings button, a visibility checkbox seeded from the current state of the visibility
 * command, and a dropdown of volume analysis fields seeded from the renderer's field. Checkbox
 * changes go through the IsVisible setter, which sends the visibility command only when the value
 * changes. Dropdown changes write the chosen field straight into the renderer's histogram
 * settings. Dispose unhooks and disposes the checkbox and dropdown, so Populate must run first.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;


namespace VolumeAnalysisPlugin.PluginTypes.TimeHistogramPluginType
{
    internal class TimeHistogramPluginType : IPluginType
    {
        #region Fields
        private ChartTimeHistogramRenderer renderer;
        private IHTMLNativeControl browser;
        private readonly Chart chart;
        private CheckBoxViewController VisibleCheckBox;
        private DropDownViewController DataSourceSelector;
        private ButtonViewController SettingsButtonController;
        #endregion

        #region Properties

        public SymbolVolumeType SymbolVolumeType { get; set; }

        private bool isVisible = false;
        private bool IsVisible
        {
            get
            {
                return this.isVisible;
            }
            set
            {
                // The guard stops a repeated value from sending the command again. When the
                // checkbox first syncs, it also prevents a command for a state the chart already
                // has.
                if (this.isVisible != value)
                {
                    this.isVisible = value;
                    this.chart.CommandProcessor.ExecuteCommand(new SetTimeHistogramVisibilityChartCommand(this.chart));
                }
            }
        }

        #endregion

        #region Constructor

        public TimeHistogramPluginType(ChartTimeHistogramRenderer renderer, IHTMLNativeControl browser, Chart chart)
        {
            this.renderer = renderer;
            this.browser = browser;
            this.chart = chart;
        }

        #endregion

        #region Handlers

        private void DataSourceSelector_ValueChanged(ViewController viewController)
        {
            // Item values are the field objects added by GetDataSourceItems, so the cast returns
            // the field the user picked.
            this.renderer.HistogramSettings.Field = (VolumeAnalysisField)this.DataSourceSelector.SelectedItem.Value;
        }

        private void Visible_ValueChanged(ViewController viewController)
        {
            this.IsVisible = this.VisibleCheckBox.Checked;
        }

        #endregion

        #region Methods

        public void Dispose()
        {
            this.VisibleCheckBox.ValueChanged -= this.Visible_ValueChanged;
            this.VisibleCheckBox.Dispose();
            this.DataSourceSelector.ValueChanged -= this.DataSourceSelector_ValueChanged;
            this.DataSourceSelector.Dispose();
        }

        public void Populate()
        {
            this.browser.UpdateHtml(ID.WINDOW, HtmlAction.ADD_CLASS, "true");

            this.SettingsButtonController = new ButtonViewController(this.browser, ID.SETTINGS);
            this.SettingsButtonController.Initialize();
            this.SettingsButtonController.Populate();
            this.SettingsButtonController.Click += (_, _) =>
            {
                // Opens the shared volume analysis settings with a fixed name rather than a
                // renderer's localized name.
                this.chart.CommandProcessor.ExecuteCommand(new OpenVolumeAnalysisSettingsChartCommand(this.chart, "Time histogram"));
            };

            this.VisibleCheckBox = new CheckBoxViewController(this.browser, ID.VISIBLE);
            this.VisibleCheckBox.Initialize();
            this.VisibleCheckBox.Populate();
            this.VisibleCheckBox.ValueChanged += this.Visible_ValueChanged;

            var cmd = new SetTimeHistogramVisibilityChartCommand(this.chart);
            // Writes the backing field rather than IsVisible, so reading the current state sends
            // no command.
            this.isVisible = cmd.IsActive;

            this.VisibleCheckBox.Checked = this.IsVisible;
            this.VisibleCheckBox.Label = "Visible";

            this.DataSourceSelector = new DropDownViewController(this.browser, ID.DATASOURCE);
            this.DataSourceSelector.Initialize();
            this.DataSourceSelector.Populate();

            // The handler is attached before Items and SetValue; if either raises ValueChanged,
            // the handler writes back the field the renderer already holds.
            this.DataSourceSelector.ValueChanged += this.DataSourceSelector_ValueChanged;
            this.DataSourceSelector.Items = this.GetDataSourceItems();
            this.DataSourceSelector.SetValue(this.renderer.HistogramSettings.Field);
        }

        private List<ComboItem> GetDataSourceItems()
        {
            List<ComboItem> items = new List<ComboItem>();

            // Each returned field becomes one item labelled with its localized name for the
            // current SymbolVolumeType, so that property must be set before Populate.
            var types = VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(true, true, true, false);

            for (int i = 0; i < types.Length; i++)
            {
                items.Add(new ComboItem(VolumeProfileUtils.GetLocalized(types[i], SymbolVolumeType), types[i]));
            }

            return items;
        }

        #endregion
    }
}
