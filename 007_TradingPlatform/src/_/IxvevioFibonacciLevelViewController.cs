/*
 * Adds extension settings to a Fibonacci level editor. These are two checkboxes for showing the
 * extension and its line, a numeric extension value, an extension label text box, a base-level
 * text box with its own checkbox, and border and back color pickers. OnInitialize copies each
 * value from the level options into its control, and OnPopulate only renders the controls. Each
 * change handler writes one control's value back into the same options object before raising the
 * base value-changed event. In UpdateControlsEnability, the show-extension checkbox gates every
 * other extension control, and the base-level text box also needs the show-base-level checkbox.
 */
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using 넎;

namespace 냤
{
    /// <summary>
    /// Each child controller's element id is this controller's ElementId followed by a fixed
    /// suffix, so all of them are addressed relative to this level's element.
    /// </summary>
    internal class IxvevioFibonacciLevelViewController : FibonacciViewController
    {
        private const string CheckboxExtensionId = "checkboxExtension";
        private const string CheckboxExtensionLineId = "checkboxExtensionLine";
        private const string NumericExtensionValueId = "numericExtensionValue";
        private const string ExtensionLabelId = "extensionLabel";
        private const string BaseLevelLabelId = "baseLevelLabel";
        private const string CheckboxShowBaseLevelId = "checkboxShowBaseLevel";
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController showExtensionCheckBox;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController showExtensionLineCheckBox;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.NumericViewController extensionValueNumeric;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.TextBoxViewController extensionLabelTextBox;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.TextBoxViewController baseLevelTextBox;
        private TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController showBaseLevelCheckBox;
        private ColorPickerViewController extensionBorderColorPicker;
        private ColorPickerViewController extensionBackColorPicker;
        /// <summary>
        /// The level object held by the base is cast on every access, so it must be a
        /// IxvevioFibonacciLevelOptions or each handler and OnInitialize will throw
        /// InvalidCastException.
        /// </summary>
        private IxvevioFibonacciLevelOptions IxvevioLevel => (IxvevioFibonacciLevelOptions)LevelOptions;
        /// <summary>
        /// The constructor only creates the child controls; none of them reads the level options
        /// until OnInitialize runs.
        /// </summary>
        public IxvevioFibonacciLevelViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindedObject, FibonacciLevelOptions levelOptions, string parentId)
            : base(bindedObject, levelOptions, parentId, g.qf.냄냜())
        {
            showExtensionCheckBox = new CheckBoxViewController(BindedObject, ElementId + g.qf.냄냻());
            showExtensionLineCheckBox = new CheckBoxViewController(BindedObject, ElementId + g.qf.냄냁());
            extensionValueNumeric = new NumericViewController(BindedObject, ElementId + g.qf.냄냱());
            extensionLabelTextBox = new TextBoxViewController(BindedObject, ElementId + g.qf.냄냠(), false);
            baseLevelTextBox = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.TextBoxViewController(BindedObject, ElementId + g.qf.냄낔(), false);
            showBaseLevelCheckBox = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.CheckBoxViewController(BindedObject, ElementId + g.qf.냄냩());
            extensionBorderColorPicker = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ColorPickerViewController(bindedObject, ElementId + g.qf.냖낖());
            extensionBackColorPicker = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ColorPickerViewController(bindedObject, ElementId + g.qf.냖넃());
        }
        protected override void OnInitialize()
        {
            // Base initialization runs first, then each control is initialized before its value is
            // assigned, so the values are in place before Populate renders anything.
            base.OnInitialize();
            showExtensionCheckBox.Initialize();
            showExtensionCheckBox.Checked = IxvevioLevel.ShowExtension;
            showExtensionLineCheckBox.Initialize();
            showExtensionLineCheckBox.Checked = IxvevioLevel.ShowExtensionLine;
            extensionValueNumeric.Initialize();
            // The extension value steps by 0.01 with two decimal places. ExtensionLevel is a
            // double, so it is cast to decimal here and back to double in OnExtensionLevelChanged.
            extensionValueNumeric.Increment = 0.01M;
            extensionValueNumeric.DecimalPlaces = 2;
            extensionValueNumeric.Value = (decimal)IxvevioLevel.ExtensionLevel;
            extensionLabelTextBox.Initialize();
            extensionLabelTextBox.Text = IxvevioLevel.ExtensionLabel;
            baseLevelTextBox.Initialize();
            baseLevelTextBox.Text = IxvevioLevel.BaseLevelText;
            showBaseLevelCheckBox.Initialize();
            showBaseLevelCheckBox.Checked = IxvevioLevel.ShowBaseLevel;
            extensionBorderColorPicker.Initialize();
            extensionBorderColorPicker.Label = g.qf.넌내();
            extensionBorderColorPicker.Color = IxvevioLevel.ExtensionBorderColor;
            extensionBackColorPicker.Initialize();
            extensionBackColorPicker.Label = g.qf.냦();
            extensionBackColorPicker.Color = IxvevioLevel.ExtensionBackColor;
        }

        /// <summary>
        /// Render-only: every control already received its value in OnInitialize, so no data is
        /// read here.
        /// </summary>
        protected override void OnPopulate()
        {
            base.OnPopulate();
            showExtensionCheckBox.Populate();
            showExtensionLineCheckBox.Populate();
            extensionValueNumeric.Populate();
            extensionLabelTextBox.Populate();
            baseLevelTextBox.Populate();
            showBaseLevelCheckBox.Populate();
            extensionBorderColorPicker.Populate();
            extensionBackColorPicker.Populate();
        }

        /// <summary>
        /// Every handler added here has a matching removal in UnsubscribeEvents; a new control
        /// needs an entry in both methods, or its handler stays attached.
        /// </summary>
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            showExtensionCheckBox.ValueChanged += OnShowExtensionChanged;
            showExtensionLineCheckBox.ValueChanged += OnShowExtensionLineChanged;
            extensionValueNumeric.ValueChanged += OnExtensionLevelChanged;
            extensionLabelTextBox.ValueChanged += OnExtensionLabelChanged;
            baseLevelTextBox.ValueChanged += OnBaseLevelTextChanged;
            showBaseLevelCheckBox.ValueChanged += OnShowBaseLevelChanged;
            extensionBorderColorPicker.ValueChanged += OnExtensionBorderColorChanged;
            extensionBackColorPicker.ValueChanged += OnExtensionBackColorChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            showExtensionCheckBox.ValueChanged -= OnShowExtensionChanged;
            showExtensionLineCheckBox.ValueChanged -= OnShowExtensionLineChanged;
            extensionValueNumeric.ValueChanged -= OnExtensionLevelChanged;
            extensionLabelTextBox.ValueChanged -= OnExtensionLabelChanged;
            baseLevelTextBox.ValueChanged -= OnBaseLevelTextChanged;
            showBaseLevelCheckBox.ValueChanged -= OnShowBaseLevelChanged;
            extensionBorderColorPicker.ValueChanged -= OnExtensionBorderColorChanged;
            extensionBackColorPicker.ValueChanged -= OnExtensionBackColorChanged;
        }

        public override void Dispose()
        {
            // The base is disposed before the child controls, the reverse of the order in
            // SettingItemPointViewController.
            base.Dispose();
            showExtensionCheckBox.Dispose();
            showExtensionLineCheckBox.Dispose();
            extensionValueNumeric.Dispose();
            extensionLabelTextBox.Dispose();
            baseLevelTextBox.Dispose();
            showBaseLevelCheckBox.Dispose();
            extensionBorderColorPicker.Dispose();
            extensionBackColorPicker.Dispose();
        }

        /// <summary>
        /// Worked case: with show-extension checked and show-base-level unchecked, every dependent
        /// control is enabled except the base-level text box. Unchecking show-extension disables
        /// all seven dependent controls, while the show-extension checkbox itself is never changed
        /// here.
        /// </summary>
        protected override void UpdateControlsEnability()
        {
            base.UpdateControlsEnability();
            extensionValueNumeric.Enabled = showExtensionCheckBox.Checked;
            showExtensionLineCheckBox.Enabled = showExtensionCheckBox.Checked;
            extensionLabelTextBox.Enabled = showExtensionCheckBox.Checked;
            baseLevelTextBox.Enabled = showExtensionCheckBox.Checked && showBaseLevelCheckBox.Checked;
            showBaseLevelCheckBox.Enabled = showExtensionCheckBox.Checked;
            extensionBorderColorPicker.Enabled = showExtensionCheckBox.Checked;
            extensionBackColorPicker.Enabled = showExtensionCheckBox.Checked;
        }

        /// <summary>
        /// Like every handler below, this writes into the shared options instance directly, so
        /// listeners see the change through the same object.
        /// </summary>
        private void OnExtensionBackColorChanged(ViewController sender)
        {
            IxvevioLevel.ExtensionBackColor = extensionBackColorPicker.Color;
            OnValueChanged(null);
        }
        private void OnExtensionBorderColorChanged(ViewController sender)
        {
            IxvevioLevel.ExtensionBorderColor = extensionBorderColorPicker.Color;
            OnValueChanged(null);
        }
        private void OnShowBaseLevelChanged(ViewController sender)
        {
            // Enablement is recomputed here because the base-level text box depends on this
            // checkbox.
            IxvevioLevel.ShowBaseLevel = showBaseLevelCheckBox.Checked;
            UpdateControlsEnability();
            OnValueChanged(null);
        }
        private void OnExtensionLabelChanged(ViewController sender)
        {
            IxvevioLevel.ExtensionLabel = extensionLabelTextBox.Text;
            OnValueChanged(null);
        }
        private void OnBaseLevelTextChanged(ViewController sender)
        {
            IxvevioLevel.BaseLevelText = baseLevelTextBox.Text;
            OnValueChanged(null);
        }
        private void OnExtensionLevelChanged(ViewController sender)
        {
            // The control's decimal is narrowed to double to match the options property.
            IxvevioLevel.ExtensionLevel = (double)extensionValueNumeric.Value;
            OnValueChanged(null);
        }
        private void OnShowExtensionLineChanged(ViewController sender)
        {
            IxvevioLevel.ShowExtensionLine = showExtensionLineCheckBox.Checked;
            OnValueChanged(null);
        }
        private void OnShowExtensionChanged(ViewController sender)
        {
            // Enablement is recomputed before notifying, so the dependent controls are already
            // enabled or disabled when listeners react.
            IxvevioLevel.ShowExtension = showExtensionCheckBox.Checked;
            UpdateControlsEnability();
            OnValueChanged(null);
        }
    }
}
