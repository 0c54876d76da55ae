/*
 * Edits one optimization range (a parameter key with min, max and increment) through a drop-down
 * and three numeric inputs. OnInitialize wires each child control, OnPopulate loads the item's
 * current values into them, and each change handler writes straight back into the
 * OptimizationValueItem shared with the owner. Choosing a parameter also sets the numeric limits
 * from that setting's own range. The remove button does not change the item; it raises Removed so
 * the owning list controller can drop it.
 */
namespace BacktestOptimizePanel.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal sealed class OptimizationValueItemViewController : TemplateViewController
    {
        private readonly DropDownViewController parameterDropDownViewController;
        private readonly NumericViewController minNumericViewController;
        private readonly NumericViewController maxNumericViewController;
        private readonly NumericViewController incrementNumericViewController;
        private readonly ButtonViewController removeButtonViewController;

        /// <summary>
        /// Shared with the owning list, so every edit made here is seen there without copying.
        /// </summary>
        private readonly OptimizationValueItem optimizationValueItem;
        /// <summary>
        /// Expected to hold double and integer settings. A setting of any other kind still sets the
        /// key in the drop-down handler but leaves the numeric limits unchanged.
        /// </summary>
        private readonly IEnumerable<SettingItem> availableSettingItems;

        public event Action<OptimizationValueItem> Removed;

        public OptimizationValueItemViewController(IHtmlBindable bindedObject, OptimizationValueItem optimizationValueItem, IEnumerable<SettingItem> availableSettingItems) : base(bindedObject, "optimization_value_item", null)
        {
            this.optimizationValueItem = optimizationValueItem;
            this.availableSettingItems = availableSettingItems;

            // Child ids are suffixes of this controller's ElementId, which keeps each item's
            // controls under its own element.
            this.parameterDropDownViewController = new DropDownViewController(bindedObject, this.ElementId + ":param");
            this.minNumericViewController = new NumericViewController(bindedObject, this.ElementId + ":min_numeric");
            this.maxNumericViewController = new NumericViewController(bindedObject, this.ElementId + ":max_numeric");
            this.incrementNumericViewController = new NumericViewController(bindedObject, this.ElementId + ":increment_numeric");
            this.removeButtonViewController = new ButtonViewController(bindedObject, this.ElementId + ":remove");
        }

        /// <summary>
        /// Each child is initialized before its handler is attached. The owner calls Initialize
        /// before Populate, so all handlers exist before values are loaded.
        /// </summary>
        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.parameterDropDownViewController.Initialize();
            this.parameterDropDownViewController.ValueChanged += this.ParameterDropDownViewController_ValueChanged;

            this.minNumericViewController.Initialize();
            this.minNumericViewController.ValueChanged += this.MinNumericViewController_ValueChanged;

            this.maxNumericViewController.Initialize();
            this.maxNumericViewController.ValueChanged += this.MaxNumericViewController_ValueChanged;

            this.incrementNumericViewController.Initialize();
            this.incrementNumericViewController.ValueChanged += this.IncrementNumericViewController_ValueChanged;

            this.removeButtonViewController.Initialize();
            this.removeButtonViewController.Click += this.RemoveButtonViewController_Click;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // The values are read before the controls are touched. A double-to-decimal cast throws
            // OverflowException for NaN, infinity or magnitudes beyond decimal's range.
            var min = (decimal)this.optimizationValueItem.Min;
            var max = (decimal)this.optimizationValueItem.Max;
            var increment = (decimal)this.optimizationValueItem.Increment;

            // Each combo item shows the setting's Text and carries its Name as the value, which is
            // what Key stores.
            this.parameterDropDownViewController.Items = this.availableSettingItems.Select(si => new ComboItem(si.Text, si.Name)).ToList();
            // A stored key selects the matching entry, or null if no setting has that name. An
            // empty key falls back to the first entry, so a new item with no key shows the first
            // available setting.
            this.parameterDropDownViewController.SelectedItem = !string.IsNullOrEmpty(this.optimizationValueItem.Key) ? this.parameterDropDownViewController.Items.FirstOrDefault(i => (string)i.Value == this.optimizationValueItem.Key) :
                this.parameterDropDownViewController.Items.FirstOrDefault();

            // Each numeric control is populated before its value is assigned.
            this.minNumericViewController.Populate();
            this.minNumericViewController.Value = min;

            this.maxNumericViewController.Populate();
            this.maxNumericViewController.Value = max;

            this.incrementNumericViewController.Populate();
            this.incrementNumericViewController.Value = increment;

            this.removeButtonViewController.Populate();
        }

        public override void Dispose()
        {
            this.minNumericViewController.ValueChanged -= this.MinNumericViewController_ValueChanged;
            this.maxNumericViewController.ValueChanged -= this.MaxNumericViewController_ValueChanged;
            this.incrementNumericViewController.ValueChanged -= this.IncrementNumericViewController_ValueChanged;
            this.removeButtonViewController.Click -= this.RemoveButtonViewController_Click;

            base.Dispose();
        }

        /// <summary>
        /// All five children follow this controller's enabled state.
        /// </summary>
        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            this.parameterDropDownViewController.Enabled = this.Enabled;
            this.minNumericViewController.Enabled = this.Enabled;
            this.maxNumericViewController.Enabled = this.Enabled;
            this.incrementNumericViewController.Enabled = this.Enabled;
            this.removeButtonViewController.Enabled = this.Enabled;
        }

        /// <summary>
        /// Writes the chosen key into the item, then looks up the setting of that name to bound the
        /// numeric inputs. An empty selection returns before storing anything. An unknown name
        /// returns after the key is already stored.
        /// </summary>
        private void ParameterDropDownViewController_ValueChanged(ViewController viewController)
        {
            var key = this.parameterDropDownViewController.SelectedItem?.Value as string;

            if (string.IsNullOrEmpty(key)) return;

            this.optimizationValueItem.Key = key;

            //obtaining setting from settingsitem
            var settingItem = this.availableSettingItems.FirstOrDefault(si => si.Name == key);
            if (settingItem == null) return;

            //setting up controller accordingly
            if (settingItem is SettingItemDouble settingItemDouble)
            {
                this.minNumericViewController.Minimum = (decimal)settingItemDouble.Minimum;
                this.minNumericViewController.Maximum = (decimal)settingItemDouble.Maximum;
                this.minNumericViewController.Increment = (decimal)settingItemDouble.Increment;
                this.minNumericViewController.DecimalPlaces = settingItemDouble.DecimalPlaces;

                this.maxNumericViewController.Minimum = (decimal)settingItemDouble.Minimum;
                this.maxNumericViewController.Maximum = (decimal)settingItemDouble.Maximum;
                this.maxNumericViewController.Increment = (decimal)settingItemDouble.Increment;
                this.maxNumericViewController.DecimalPlaces = settingItemDouble.DecimalPlaces;

                this.incrementNumericViewController.Minimum = (decimal)settingItemDouble.Increment;
                this.incrementNumericViewController.Maximum = (decimal)(settingItemDouble.Maximum - settingItemDouble.Minimum);
                this.incrementNumericViewController.Increment = (decimal)settingItemDouble.Increment;
                this.incrementNumericViewController.DecimalPlaces = settingItemDouble.DecimalPlaces;
            }
            else if (settingItem is SettingItemInteger settingItemInteger)
            {
                this.minNumericViewController.Minimum = (decimal)settingItemInteger.Minimum;
                this.minNumericViewController.Maximum = (decimal)settingItemInteger.Maximum;
                this.minNumericViewController.Increment = (decimal)settingItemInteger.Increment;
                this.minNumericViewController.DecimalPlaces = 0;

                this.maxNumericViewController.Minimum = (decimal)settingItemInteger.Minimum;
                this.maxNumericViewController.Maximum = (decimal)settingItemInteger.Maximum;
                this.maxNumericViewController.Increment = (decimal)settingItemInteger.Increment;
                this.maxNumericViewController.DecimalPlaces = 0;

                this.incrementNumericViewController.Minimum = (decimal)settingItemInteger.Increment;
                // The span is computed in double so Maximum minus Minimum cannot overflow int,
                // then it is clamped. For Minimum int.MinValue and Maximum int.MaxValue, the span
                // is about 4.29 billion and the limit becomes 2147483647.
                this.incrementNumericViewController.Maximum = (int)Math.Min((double)settingItemInteger.Maximum - settingItemInteger.Minimum, int.MaxValue);
                this.incrementNumericViewController.Increment = (decimal)settingItemInteger.Increment;
                this.incrementNumericViewController.DecimalPlaces = 0;
            }
        }

        private void MinNumericViewController_ValueChanged(ViewController viewController)
        {
            // Each numeric handler converts the control's decimal back to double and stores it at
            // once, so the item follows the control value by value.
            this.optimizationValueItem.Min = (double)this.minNumericViewController.Value;
        }

        private void MaxNumericViewController_ValueChanged(ViewController viewController)
        {
            this.optimizationValueItem.Max = (double)this.maxNumericViewController.Value;
        }

        private void IncrementNumericViewController_ValueChanged(ViewController viewController)
        {
            this.optimizationValueItem.Increment = (double)this.incrementNumericViewController.Value;
        }

        private void RemoveButtonViewController_Click(object sender, EventArgs e)
        {
            // Passes the item rather than this controller, so the owner can remove it from its
            // model list. The owner then disposes this controller while repopulating.
            this.Removed?.Invoke(this.optimizationValueItem);
        }
    }
}
