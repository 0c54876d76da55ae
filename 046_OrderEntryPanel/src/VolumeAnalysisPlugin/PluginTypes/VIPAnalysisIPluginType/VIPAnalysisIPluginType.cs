/*
 * Drives the VIP analysis quick-settings panel in an HTML view. Populate shows the window and
 * builds child controllers for a settings button, a Visible check box, one row per non-hidden
 * range item of the chart's VIP analysis data cache tool, and a data-source drop-down. Each
 * control writes its change into that cache tool and then refreshes the chart through the supplied
 * callback. Visibility changes and per-item line toggles also reload the tool's data for the
 * stored sessions container and time zone, while a data-source change only refreshes. Each
 * VIPAnalysisItemViewController binds one range item and reports check-box toggles to its owner
 * through OnItemStateChanged.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Enums;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeProfile.Builders;
using PresentationLayer = TradingPlatform.PresentationLayer;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

namespace VolumeAnalysisPlugin.PluginTypes.VIPAnalysisIPluginType
{
    internal sealed class VIPAnalysisIPluginType : IPluginType
    {
        public SymbolVolumeType SymbolVolumeType { get; set; }

        private readonly IHTMLNativeControl browser;

        private CheckBoxViewController visibleCheckBox;
        private DropDownViewController dataSourceSelector;
        /// <summary>
        /// Filled by Populate with one controller per non-hidden range item, in the order of the
        /// tool's AllItems.
        /// </summary>
        private readonly List<VIPAnalysisItemViewController> rangeControllers;
        private ButtonViewController settingsButtonController;
        private Action refreshChart;
        private readonly PresentationLayer.Renderers.Chart.Chart chart;
        private readonly ISessionsContainer? sessionsContainer;
        private readonly TimeZone currentTimezone;
        private readonly PresentationLayer.Renderers.Chart.VIPAnalysisLineToolView vipAnalysisToolView;
		/// <summary>
		/// Evaluated on every access by casting the view's data cache tool, and dereferenced below
		/// without a null check, so the view must carry a VIPAnalysisDataCacheTool before Populate
		/// runs.
		/// </summary>
		private PresentationLayer.Renderers.Chart.VIPAnalysisDataCacheTool? vipAnalysisDataCacheTool => vipAnalysisToolView.dataCacheTool as PresentationLayer.Renderers.Chart.VIPAnalysisDataCacheTool;


		public VIPAnalysisIPluginType(PresentationLayer.Renderers.Chart.VIPAnalysisLineToolView vIPAnalysisLineToolView, IHTMLNativeControl browser, 
            Action refreshChart, PresentationLayer.Renderers.Chart.Chart chart, ISessionsContainer sessionsContainer, 
            TimeZone currentTimezone)
        {
            this.browser = browser;
            this.vipAnalysisToolView = vIPAnalysisLineToolView;
            rangeControllers = new List<VIPAnalysisItemViewController>();
            this.refreshChart = refreshChart;
            this.chart = chart;
            this.sessionsContainer = sessionsContainer;
            this.currentTimezone = currentTimezone;
        }

        bool isVisible;
        /// <summary>
        /// Setting this pushes the flag to the cache tool, refreshes the chart and then reloads the
        /// tool's data without clearing anything (both flags false).
        /// </summary>
        private bool IsVisible
        {
            get => isVisible;
            set
            {
                // Repeating the same value does nothing, so redundant check-box events cause no
                // refresh or reload.
                if (isVisible != value)
                {
                    isVisible = value;
					this.vipAnalysisDataCacheTool.Visible = isVisible;
					this.refreshChart?.Invoke();
					this.vipAnalysisDataCacheTool.ReloadData(this.sessionsContainer, false, false, this.currentTimezone);
                }
            }
        }

        /// <summary>
        /// Call to populate settings values to view controllers
        /// </summary>
        public void Populate()
        {
            // Makes the panel's root element visible before its child controls are bound.
            browser.UpdateHtml(ID.WINDOW, HtmlAction.Visible, "true");

            // Settings button
            settingsButtonController = new ButtonViewController(browser, ID.SETTINGS);
            settingsButtonController.Initialize();
            settingsButtonController.Populate();
            // Opens the chart's own settings dialog for this drawing by running a chart command
            // rather than building a dialog here.
            settingsButtonController.Click += (_, _) =>
            {
                this.chart.CommandProcessor.ExecuteCommand(new PresentationLayer.Renderers.Chart.Commands.Drawings.ShowSelectedDrawingSettingsChartCommand(this.chart, this.vipAnalysisToolView));
			};

            // Visible
            visibleCheckBox = new CheckBoxViewController(browser, ID.VISIBLE);
            visibleCheckBox.Initialize();
            visibleCheckBox.Populate();
            visibleCheckBox.ValueChanged += Visible_ValueChanged;
            // Writes the backing field directly, so the initial sync from the tool skips the
            // setter's refresh and reload.
            this.isVisible = this.vipAnalysisDataCacheTool.Visible;
            // If assigning Checked raises ValueChanged, the handler finds IsVisible unchanged and
            // does nothing.
            visibleCheckBox.Checked = IsVisible;
			visibleCheckBox.Label = @"Visible";

            // Counts only the rows actually created, because hidden items are skipped before the
            // increment.
            var iter = 0;


            // Runs before the loop, which reads each item's Hidden flag.
            this.vipAnalysisDataCacheTool.UpdateAdditionalRangesVisibility();
            foreach (var rangeItem in this.vipAnalysisDataCacheTool.AllItems)
            {
                if (rangeItem.Hidden)
                {
                    continue;
                }

                // A separator is added to the 10th, 19th and 22nd visible rows, because iter is
                // zero-based; for example, the first visible item has iter 0 and gets none.
                var c = new VIPAnalysisItemViewController(browser, rangeItem, iter is 9 or 18 or 21, "vipAnalysis:parent");
                c.OnItemStateChanged += C_OnItemStateChanged;
                c.Initialize();
                c.Populate();
                rangeControllers.Add(c);

				iter++;
            }




            // The id is prefixed with the panel's namespace, giving "vipAnalysis:datasource".
            this.dataSourceSelector = new DropDownViewController(this.browser, "vipAnalysis:" + ID.DATASOURCE);
            this.dataSourceSelector.Initialize();
            this.dataSourceSelector.Populate();
            // The handler is attached before Items and SetValue, so if SetValue raises
            // ValueChanged, the tool's current field is written back and the chart is refreshed
            // once.
            this.dataSourceSelector.ValueChanged += this.DataSourceSelector_ValueChanged;
            this.dataSourceSelector.Items = GetDataSourceItems();
            // The tool is read through its POCLineDataCacheTool base to preselect the field it
            // currently uses.
            this.dataSourceSelector.SetValue(((PresentationLayer.Renderers.Chart.POCLineDataCacheTool)this.vipAnalysisDataCacheTool).Field); 
        }

        /// <summary>
        /// Gets the same refresh-then-reload sequence as a visibility change, so a toggled range
        /// line is redrawn with fresh data.
        /// </summary>
        private void C_OnItemStateChanged(VIPAnalysisItemViewController obj)
        {
            refreshChart?.Invoke();
            this.vipAnalysisDataCacheTool.ReloadData(this.sessionsContainer, false, false, this.currentTimezone);
        }

        public void Dispose()
        {
            visibleCheckBox.ValueChanged -= Visible_ValueChanged;
            visibleCheckBox.Dispose();
        }

        private List<ComboItem> GetDataSourceItems()
        {
            var result = new List<ComboItem>();

            // Each combo item's title is localized for the current SymbolVolumeType, and its value
            // is the field enum itself, which DataSourceSelector_ValueChanged casts back.
            VolumeAnalysisField[] items = VolumeProfileUtils.VolumeAnalysisResultItemFieldTypes(false, false, true, false);
            for (var i = 0; i < items.Length; i++)
            {
                result.Add(new ComboItem(VolumeProfileUtils.GetLocalized(items[i], SymbolVolumeType), items[i]));
            }

            return result;
        }

        private void DataSourceSelector_ValueChanged(ViewController viewController)
        {
            VolumeAnalysisField field = (VolumeAnalysisField)dataSourceSelector.SelectedItem.Value;
			((PresentationLayer.Renderers.Chart.POCLineDataCacheTool)this.vipAnalysisDataCacheTool).Field = field;
			// Only refreshes the chart here; unlike the visibility and item handlers, no data
			// reload follows.
			this.refreshChart?.Invoke();
        }

        private void Visible_ValueChanged(ViewController viewController)
        {
            IsVisible = visibleCheckBox.Checked;
        }
    }

    /// <summary>
    /// One row of the range list, bound to a single range item whose ShowLine and Color it edits in
    /// place.
    /// </summary>
    internal sealed class VIPAnalysisItemViewController : TemplateViewController
    {
        private CheckBoxViewController checkBox;
        private ColorPickerViewController defaultColorPicker;
        private readonly PresentationLayer.Renderers.Chart.WeekPOCLineDataCacheToolItem model;
        private bool separator;

        public event Action<VIPAnalysisItemViewController> OnItemStateChanged;

        public VIPAnalysisItemViewController(IHtmlBindable bindedObject, PresentationLayer.Renderers.Chart.WeekPOCLineDataCacheToolItem rangeItem,
            bool separator, string parentId = null) : base(bindedObject, "vipAnalysis:list-element", parentId)
        {
            this.model = rangeItem;
            this.separator = separator;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            // Child element ids are derived from this row's ElementId, so each row's check box and
            // colour picker stay distinct in the page.
            checkBox = new CheckBoxViewController(base.BindedObject, ElementId + ":" + ID.CHECKBOX);
            defaultColorPicker = new ColorPickerViewController(base.BindedObject, ElementId + ":default");
            checkBox.Initialize();
            defaultColorPicker.Initialize();
            // Shows the colour-picker element itself, addressed by its derived
            // "…:default:color_picker" id.
            base.BindedObject.UpdateHtml($"{ElementId}:default:color_picker", HtmlAction.Visible, "true");

            if (this.separator)
            {
                // A null ElementId is passed as an empty string.
                base.BindedObject.UpdateHtml(this.ElementId ?? "", HtmlAction.AddClass, "withSeparator");
            }
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            checkBox.ValueChanged += CheckBox_ValueChanged;
            defaultColorPicker.ValueChanged += DefaultColorPicker_ValueChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            checkBox.ValueChanged -= CheckBox_ValueChanged;
            defaultColorPicker.ValueChanged -= DefaultColorPicker_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            checkBox.Populate();
            defaultColorPicker.Populate();
            PopulateColorControllers();

            checkBox.Label = this.model.Text;
            // Assigning Checked from the model can raise ValueChanged, but CheckBox_ValueChanged
            // then finds the values equal and returns.
            checkBox.Checked = this.model.ShowLine;
        }

        internal void PopulateColorControllers()
        {
            defaultColorPicker.Color = this.model.Color;
        }

        private void CheckBox_ValueChanged(ViewController viewController)
        {
            // Skips echoes where the check box already matches the model, so OnItemStateChanged
            // fires only for real toggles.
            if (this.model.ShowLine == ((CheckBoxViewController)viewController).Checked)
            {
                return;
            }

            this.model.ShowLine = ((CheckBoxViewController)viewController).Checked;

            // The "disabled" class is kept in step with ShowLine, so the picker looks greyed out
            // exactly when the line is hidden.
            if (this.model.ShowLine)
            {
                this.defaultColorPicker.RemoveClass("disabled");
            }
            else
            {
                this.defaultColorPicker.AddClass("disabled");
            }

            this.defaultColorPicker.Enabled = this.model.ShowLine;

			// The owner handles this by refreshing the chart and reloading data.
			OnItemStateChanged?.Invoke(this);
		}

        private void DefaultColorPicker_ValueChanged(ViewController viewController)
        {
            // A colour change only updates the model and raises no event, so no refresh or reload
            // is requested from here.
            var val = ((ColorPickerViewController)viewController).Color;
            this.model.Color = val;
        }
    }

    public static class ID
    {
        public static string SETTINGS = "settingsvipAnalysis";
        public static string WINDOW = "vipAnalysis";
        public static string VISIBLE = "vipAnalysis:visible";
        public static string DATASOURCE = "datasource";
        public static string CHECKBOX = "checkBox";
    }
}
