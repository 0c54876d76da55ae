/*
 * Drives the time statistics panel of an HTML view for a chart's bar statistics renderer. The
 * constructor wires the settings button, the priority button and a visibility checkbox seeded from
 * the visibility command's state. Populate then adds one checkbox row per statistics column,
 * ordered by SortIndex, and each row flips its column's Visible flag when toggled. The priority
 * button sends the column settings to a separate plugin with a callback that writes the returned
 * settings back into the renderer by column and re-sorts them. Dispose unhooks and disposes only
 * the visibility checkbox.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;

namespace VolumeAnalysisPlugin.PluginTypes.TimeStatisticsPluginType
{
    public class TimeStatisticsPluginType : IPluginType
    {
        #region Fields

        private ChartBarStatisticRenderer barStatisticsRenderer;
        private readonly IHTMLNativeControl bindedObject;
        private readonly Chart chart;
        private CheckBoxViewController VisibleCheckBox;
        /// <summary>
        /// Row controllers built by Populate; each call replaces the old list with a new one.
        /// </summary>
        private List<CheckBoxController> controllers;
        private ButtonViewController SettingsButtonController;
        private ButtonViewController PriorutyButtonController;
        #endregion

        #region Properties

        public SymbolVolumeType SymbolVolumeType { get; set; }

        private bool isVisible;
        private bool IsVisible
        {
            get
            {
                return isVisible;
            }
            set
            {
                // Only a change sends the visibility command, so a checkbox event carrying the
                // current value does nothing.
                if (isVisible != value)
                {
                    isVisible = value;
                    chart.CommandProcessor.ExecuteCommand(new SetTimeStatisticsVisibilityChartCommand(chart));
                }
            }
        }

        #endregion

        #region Constructor

        public TimeStatisticsPluginType(ChartBarStatisticRenderer barStatisticsRenderer, IHTMLNativeControl bindedObject, Chart chart)
        {
            this.barStatisticsRenderer = barStatisticsRenderer;
            this.bindedObject = bindedObject;
            this.chart = chart;
            this.SettingsButtonController = new ButtonViewController(this.bindedObject, ID.SETTINGS);
            this.SettingsButtonController.Initialize();
            this.SettingsButtonController.Populate();
            this.SettingsButtonController.Click += (_, _) =>
            {
                this.chart.CommandProcessor.ExecuteCommand(new OpenVolumeAnalysisSettingsChartCommand(this.chart, "Time statistics"));
            };
            this.PriorutyButtonController = new ButtonViewController(this.bindedObject, ID.PRIORITY);
            this.PriorutyButtonController.Initialize();
            this.PriorutyButtonController.Populate();
            this.PriorutyButtonController.Click += this.OnPriorutyButton_Click;
            this.VisibleCheckBox = new CheckBoxViewController(this.bindedObject, ID.VISIBLE);
            this.VisibleCheckBox.Initialize();
            this.VisibleCheckBox.Populate();
            this.VisibleCheckBox.ValueChanged += this.Visible_ValueChanged;

            var cmd = new SetTimeStatisticsVisibilityChartCommand(chart);
            // Sets the backing field directly so that reading the current state sends no command;
            // the checkbox below is then made to match it.
            this.isVisible = cmd.IsActive;

            this.VisibleCheckBox.Checked = this.IsVisible;
            this.VisibleCheckBox.Label = "Visible";

        }

        #endregion

        #region Methods

        /// <summary>
        /// Populates the data
        /// </summary>
        public void Populate()
        {
            this.bindedObject.UpdateHtml(ID.WINDOW, HtmlAction.ADD_CLASS, "true");
            controllers = new List<CheckBoxController>();
            // For example, columns with SortIndex 2, 0 and 1 produce rows in the order 0, 1, 2.
            // Each row shares its settings object with the renderer, so toggling a row changes the
            // renderer's column directly.
            foreach (var entry in barStatisticsRenderer.ColumnsSettings.OrderBy((entry) => entry.Value.SortIndex).ToDictionary((entry) => entry.Key, (entry) => entry.Value))
            {

                // Rows go under the shared parent element, each labelled with the column's short
                // localized name for the current SymbolVolumeType.
                var controller = new CheckBoxController(bindedObject, entry.Value, ChartBarStatisticRenderer.GetShortLocalizedField(entry.Key, SymbolVolumeType), "timeStatistics:parent");
                controller.Initialize();
                controller.Populate();
                controllers.Add(controller);
            }
        }

        /// <summary>
        /// Disposes the data
        /// </summary>
        public void Dispose()
        {
            this.VisibleCheckBox.ValueChanged -= this.Visible_ValueChanged;
            this.VisibleCheckBox.Dispose();
        }

        private void Visible_ValueChanged(ViewController viewController)
        {
            this.IsVisible = this.VisibleCheckBox.Checked;
        }

        private void OnPriorutyButton_Click(object sender, EventArgs e)
        {
            PluginParameters parameters = new PluginParameters();

            // Runs when the priority plugin returns. Each item's Id is parsed back to its
            // BarStatisticField, so an Id that isn't a field name makes Enum.Parse throw.
            Action<IEnumerable<IVisualPriority>> callback = (output) =>
            {
                foreach (var item in output)
                {
                    BarStatisticField field = (BarStatisticField)Enum.Parse(typeof(BarStatisticField), item.Id);
                    barStatisticsRenderer.ColumnsSettings[field] = (ChartBarStatisticRendererColumnSettings)item;
                }
                // After the new settings are stored, replaces the dictionary with a copy built in
                // SortIndex order.
                var sortedColumns = barStatisticsRenderer.ColumnsSettings.OrderBy((entry) => entry.Value.SortIndex).ToDictionary((entry) => entry.Key, (entry) => entry.Value);
                barStatisticsRenderer.ColumnsSettings = sortedColumns;
            };

            parameters.Add("CALLBACK", callback);

            var listOfItems = new List<IVisualPriority>();
            foreach (var column in barStatisticsRenderer.ColumnsSettings)
            {
                // Ids are set from the field names here so the callback can map each returned item
                // back to its key.
                column.Value.Id = column.Key.ToString();
                listOfItems.Add(column.Value);
            }

            parameters.Add("PARAMETER", listOfItems);
            parameters.Add("PARAMETER2", 1);
            parameters.Add("PARAMETER3", true);

            // The Marker combines the panel name with the chart's ID.
            var command = new ApplicationCommandOpenPlugin
            {
                Name = "PriorityPlugin",
                Marker = "timeStatistics:" + this.chart.ID,
                Parameters = parameters
            };

            Application.Instance.SendCommand(command);
        }
        #endregion
    }

    /// <summary>
    /// One list row: a template element holding a checkbox bound to one column's Visible flag.
    /// </summary>
    class CheckBoxController : TemplateViewController
    {
        CheckBoxViewController checkBox;
        ChartBarStatisticRendererColumnSettings column;
        String Text;
        public CheckBoxController(IHtmlBindable bindedObject, ChartBarStatisticRendererColumnSettings column, String text, String parentId = null) : base(bindedObject, "timeStatistics:list-element", parentId)
        {
            Text = text;
            this.column = column;
            // The checkbox id is this row's element id plus the CHECKBOX suffix, so each row
            // addresses its own checkbox.
            checkBox = new CheckBoxViewController(BindedObject, this.ElementId + ":" + ID.CHECKBOX);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            checkBox.Initialize();
            checkBox.Label = Text;
            // Checked starts from the column's Visible flag, and CheckBox_ValueChanged keeps the
            // two paired by inverting that flag on each change.
            checkBox.Checked = column.Visible;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            checkBox.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            checkBox.ValueChanged += CheckBox_ValueChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            checkBox.ValueChanged -= CheckBox_ValueChanged;
        }

        public override void Dispose()
        {
            base.Dispose();
            checkBox.Dispose();
        }

        private void CheckBox_ValueChanged(ViewController viewController)
        {
            column.Visible = !column.Visible;
        }


    }

}
