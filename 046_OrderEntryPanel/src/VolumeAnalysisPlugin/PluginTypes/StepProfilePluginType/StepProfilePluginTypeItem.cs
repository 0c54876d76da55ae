/*
 * Renders one row of the step profile list from an HTML template and binds its controls to a
 * single step profile renderer. OnInitialize creates the label, the visibility checkbox, the data
 * source and step base drop-downs, and the step coefficient numeric field, each with an id
 * prefixed by the row's ElementId. OnPopulate then pushes them to the page. Change handlers write
 * each new value straight to the renderer, while visibility goes through the renderer's chart
 * command.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace VolumeAnalysisPlugin.PluginTypes.StepProfilePluginType
{
    internal sealed class StepProfilePluginTypeItem : TemplateViewController
    {
        /// <summary>
        /// Name of the HTML template that each row is created from.
        /// </summary>
        private const string TEMPLATE_ITEM = "step_list_element";

        private readonly ChartStepProfileRenderer renderer;
        private readonly IHTMLNativeControl browser;
        private readonly IChartCommandProcessor commandProcessor;

        private CheckBoxViewController visibleCheckBox;
        private DropDownViewController dataSourceSelector;
        private DropDownViewController stepBaseSelector;
        private NumericViewController stepKoefSelector;
        private LabelViewController labelController;
        private readonly SymbolVolumeType symbolVolumeType;
        private readonly IChartCommand chartCommand;
        private bool isVisible;
        /// <summary>
        /// The setter changes the command's Visibility and executes a clone of it only on a real
        /// change. For example, unchecking a visible row sets Visibility to false and runs one
        /// cloned command.
        /// </summary>
        private bool IsVisible
        {
            get => isVisible;
            set
            {
                if (isVisible != value)
                {
                    isVisible = value;
                    renderer.ChartCommand.Visibility = value;
                    commandProcessor.ExecuteCommand(renderer.ChartCommand.Clone() as IChartCommand);
                }
            }
        }
        public StepProfilePluginTypeItem(ChartStepProfileRenderer renderer, IHTMLNativeControl browser, IChartCommandProcessor commandProcessor,
            SymbolVolumeType symbolVolumeType, string parentId)
            : base(browser, TEMPLATE_ITEM, parentId)
        {
            this.renderer = renderer;
            this.browser = browser;
            this.commandProcessor = commandProcessor;
            this.symbolVolumeType = symbolVolumeType;
            // Seeds the state from the command. The first assignment to the checkbox therefore
            // matches it, and the equality guard means it runs no command.
            this.isVisible = this.renderer.ChartCommand.IsActive;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Ids are prefixed with ElementId so several rows in one list keep distinct ids; a row
            // with ElementId e gets e:visible, e:datasourceStep and so on.
            labelController = new LabelViewController(browser, $"{ElementId}:elementLabel");
            labelController.Initialize();
            labelController.Text = renderer.LocalizedRendererName;
            visibleCheckBox = new CheckBoxViewController(browser, $"{ElementId}:visible");
            visibleCheckBox.Initialize();
            visibleCheckBox.ValueChanged += Visible_ValueChanged;
            visibleCheckBox.Checked = this.IsVisible;
            visibleCheckBox.Label = "Visible".loc();
            dataSourceSelector = new DropDownViewController(browser, $"{ElementId}:{ID.DATASOURCE}");
            dataSourceSelector.Initialize();
            dataSourceSelector.ValueChanged += DataSourceSelector_ValueChanged;
            // Items must exist before SetValue can select the renderer's current field.
            dataSourceSelector.Items = GetDataSourceItems();
            dataSourceSelector.SetValue(renderer.ContentSettings.Field);
            stepBaseSelector = new DropDownViewController(browser, $"{ElementId}:{ID.STEPBASE}");
            stepBaseSelector.Initialize();
            stepBaseSelector.ValueChanged += StepBaseSelector_ValueChanged;
            stepBaseSelector.Items = GetStepBaseItems();
            stepBaseSelector.SetValue(renderer.StepValue);
            // The coefficient input is limited to whole numbers from 1 to 1000, in steps of 1.
            stepKoefSelector = new NumericViewController(browser, $"{ElementId}:{ID.STEPKOEF}");
            stepKoefSelector.Initialize();
            stepKoefSelector.Increment = 1;
            stepKoefSelector.DecimalPlaces = 0;
            stepKoefSelector.Minimum = 1;
            stepKoefSelector.Maximum = 1000;
            stepKoefSelector.Value = renderer.StepCoefficient;
            stepKoefSelector.ValueChanged += StepKoefSelector_ValueChanged;
        }

        /// <summary>
        /// Needs OnInitialize to have run first, because it populates the children that
        /// OnInitialize creates; before that those fields are null.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();

            visibleCheckBox.Populate();
            dataSourceSelector.Populate();
            stepBaseSelector.Populate();
            stepKoefSelector.Populate();
            labelController.Populate();
        }

        /// <summary>
        /// Detaches the handlers of the three selectors before disposing them.
        /// </summary>
        public override void Dispose()
        {
            base.Dispose();

            dataSourceSelector.ValueChanged -= DataSourceSelector_ValueChanged;
            dataSourceSelector.Dispose();
            stepBaseSelector.ValueChanged -= StepBaseSelector_ValueChanged;
            stepBaseSelector.Dispose();
            stepKoefSelector.ValueChanged -= StepKoefSelector_ValueChanged;
            stepKoefSelector.Dispose();
        }

        private void StepBaseSelector_ValueChanged(ViewController viewController)
        {
            renderer.StepValue = (StepProfilePeriod)stepBaseSelector.SelectedItem.Value;
        }

        private void DataSourceSelector_ValueChanged(ViewController viewController)
        {
            renderer.ContentSettings.Field = (VolumeAnalysisField)dataSourceSelector.SelectedItem.Value;
        }

        private void Visible_ValueChanged(ViewController viewController)
        {
            IsVisible = visibleCheckBox.Checked;
        }
		
        /// <summary>
        /// The value is cast to int before it is written to the renderer.
        /// </summary>
        private void StepKoefSelector_ValueChanged(ViewController viewController)
        {
            renderer.StepCoefficient = (int)stepKoefSelector.Value;
        }

        /// <summary>
        /// Fetches the field list with its own flag set, so the list can differ from the side
        /// profile's. Each field is labeled for the symbol volume type given at construction.
        /// </summary>
        private List<ComboItem> GetDataSourceItems()
        {
            var list = new List<ComboItem>();
            var types = VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(false, false, true, false);

            for (var i = 0; i < types.Length; i++)
            {
                list.Add(new ComboItem(VolumeProfileUtils.GetLocalized(types[i], symbolVolumeType), types[i]));
            }

            return list;
        }

        /// <summary>
        /// Fixed list from minute to month, each entry labeled by its enum description. SetValue in
        /// OnInitialize picks the renderer's current period from it.
        /// </summary>
        private List<ComboItem> GetStepBaseItems()
        {
            return [
                new ComboItem(StepProfilePeriod.Minute.GetDescription(), StepProfilePeriod.Minute),
                new ComboItem(StepProfilePeriod.Hour.GetDescription(), StepProfilePeriod.Hour),
                new ComboItem(StepProfilePeriod.Day.GetDescription(), StepProfilePeriod.Day),
                new ComboItem(StepProfilePeriod.Week.GetDescription(), StepProfilePeriod.Week),
                new ComboItem(StepProfilePeriod.Month.GetDescription(), StepProfilePeriod.Month)
                ];
        }
    }
}
