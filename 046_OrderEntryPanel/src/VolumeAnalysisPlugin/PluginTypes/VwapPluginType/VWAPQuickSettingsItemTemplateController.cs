/*
 * Binds one ChartVwapRenderer to a template row with a label, a Visible check box, a base-period
 * drop-down and a period-value numeric box, all addressed by ids built from this row's ElementId.
 * OnInitialize copies the renderer's current settings into the controls, setting up the drop-down
 * and the numeric box only when the matching setting item has the expected type. User edits are
 * written into the setting item inside a user-reason scope and applied by assigning it to
 * Renderer.Settings. Visibility is not applied here; it is passed to the owner through
 * OnVIsibilityChanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Chart.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace VolumeAnalysisPlugin.PluginTypes.VwapPluginType
{
	internal class VWAPQuickSettingsItemTemplateController : TemplateViewController
	{
		private readonly CheckBoxViewController _visibleCheckBox;
        private readonly DropDownViewController _basePeriodController;
        private readonly NumericViewController _periodValueNumericController;
        private readonly LabelViewController _labelViewController;

        internal ChartVwapRenderer Renderer { get; private set; }

        internal event Action<VWAPChartActionDetails> OnVIsibilityChanged;

		public VWAPQuickSettingsItemTemplateController(IHtmlBindable bindedObject, ChartVwapRenderer renderer, string parentId = null)
			: base(bindedObject, "vwapLine", parentId)
		{
			this.Renderer = renderer;
            this._labelViewController = new LabelViewController(bindedObject, ElementId + ":label");
            this._visibleCheckBox = new CheckBoxViewController(bindedObject, ElementId + ":visible");
            this._basePeriodController = new DropDownViewController(bindedObject, ElementId + ":basePeriod");
            this._periodValueNumericController = new NumericViewController(bindedObject, ElementId + ":periodValue");
        }

		protected override void OnInitialize()
		{
			base.OnInitialize();

            this._visibleCheckBox.Initialize();
            // Seeding Checked from the renderer lets VisibleCheckBox_ValueChanged ignore any event
            // this assignment raises.
            this._visibleCheckBox.Checked = this.Renderer.Visible;

            this._labelViewController.Initialize();
            this._labelViewController.Text = Renderer.LocalizedRendererName;

            var si = this.Renderer.BasePeriodSI as SettingItemSelectorLocalized;
            if (si != null)
            {
                this._basePeriodController.Initialize();
                this._basePeriodController.Items = ToComboItems(si.Items);
                // The current choice is matched by the underlying value, not the title; if none
                // matches, FirstOrDefault leaves no selection.
                this._basePeriodController.SelectedItem = this._basePeriodController.Items.FirstOrDefault(i => i.Value.Equals(((SelectItem)si.Value).Value));
            }
            
            var pv = this.Renderer.PeriodValueSI as SettingItemInteger;
            if (pv != null)
            {
                this._periodValueNumericController.Initialize();
                this._periodValueNumericController.Increment = pv.Increment;
                // Zero decimal places keep the box to whole numbers, matching the integer setting
                // written back in PeriodValueNumericController_ValueChanged.
                this._periodValueNumericController.DecimalPlaces = 0;
                this._periodValueNumericController.Maximum = pv.Maximum;
                this._periodValueNumericController.Minimum = pv.Minimum;
                this._periodValueNumericController.Value = Convert.ToDecimal(pv.Value);
            }
        }

		protected override void OnPopulate()
		{
			// Populate is called on all three inputs even when OnInitialize skipped them because
			// the setting item had another type.
			this._visibleCheckBox.Populate();
            this._periodValueNumericController.Populate();
            this._basePeriodController.Populate();

			base.OnPopulate();
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();
			this._visibleCheckBox.ValueChanged += VisibleCheckBox_ValueChanged;
            this._basePeriodController.ValueChanged += BasePeriodController_ValueChanged;
            this._periodValueNumericController.ValueChanged += PeriodValueNumericController_ValueChanged;
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();
			this._visibleCheckBox.ValueChanged -= VisibleCheckBox_ValueChanged;
            this._basePeriodController.ValueChanged -= BasePeriodController_ValueChanged;
            this._periodValueNumericController.ValueChanged -= PeriodValueNumericController_ValueChanged;
        }

        private void PeriodValueNumericController_ValueChanged(ViewController viewController)
        {
            var si = this.Renderer.PeriodValueSI as SettingItemInteger;
            if (si != null)
            {
                si.InvokeActionWithReason(SettingItemValueChangingReason.User, () =>
                {
                    // The decimal-to-int cast drops any fractional part; for example, 14.0 becomes
                    // 14.
                    si.Value = (int)this._periodValueNumericController.Value;

                    // Assigning a one-item list applies just this changed setting to the renderer.
                    this.Renderer.Settings = new List<SettingItem>() { si };
                });
            }
        }

        private void BasePeriodController_ValueChanged(ViewController viewController)
        {
            var si = this.Renderer.BasePeriodSI as SettingItemSelectorLocalized;
            if (si != null)
            {
                si.InvokeActionWithReason(SettingItemValueChangingReason.User, () =>
                {
                    // A new SelectItem is built from the chosen combo item's title and value
                    // instead of reusing an item from the selector.
                    si.Value = new SelectItem(this._basePeriodController.SelectedItem.Title, this._basePeriodController.SelectedItem.Value);

                    this.Renderer.Settings = new List<SettingItem>() { si };
                });
            }
        }

		private void VisibleCheckBox_ValueChanged(ViewController viewController)
		{
			if (this.Renderer.Visible == this._visibleCheckBox.Checked)
			{
				return;
			}
			// Index identifies the renderer's chart command, so the owner can tell which VWAP line
			// to show or hide.
			this.OnVIsibilityChanged?.Invoke(new VWAPChartActionDetails()
			{
				Visibility = this._visibleCheckBox.Checked,
				Index = this.Renderer.ChartCommand.Index
            });
		}
        private List<ComboItem> ToComboItems(List<SelectItem> items)
        {
            var resultComboItems = new List<ComboItem>();
            foreach (var item in items)
            {
                // Each item's value must implement IComparable, or the cast throws
                // InvalidCastException.
                resultComboItems.Add(new ComboItem(item.Text, (IComparable)item.Value));
            }

            return resultComboItems;
        }
    }
}
