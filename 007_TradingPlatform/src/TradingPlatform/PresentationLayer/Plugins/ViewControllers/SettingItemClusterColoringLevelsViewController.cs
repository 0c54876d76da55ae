/*
 * Edits one VolumeProfileCustomColoringLevel through four child controls: a check box, a numeric
 * box, and a left and a right colour picker. The controller keeps its own working level, filled in
 * the constructor from the setting's value. Each child's change handler writes into that working
 * level and then calls ApplyLevel, which stores a fresh copy in the setting item and raises the
 * value-changed notification. Initialize creates the children and sets the right picker's
 * visibility, and Populate loads the level's fields and the item's numeric limits into them. The
 * check box controls whether the other three are enabled.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System.Drawing;
    using global::TradingPlatform.BusinessLayer;
    using global::TradingPlatform.BusinessLayer.Utils;
    using global::TradingPlatform.PresentationLayer.Plugins;
    using global::TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    /// <summary>
    ///     Represents ViewController of <see cref="SettingItemClusterColoringLevel"/>.
    /// </summary>
    public class SettingItemClusterColoringLevelsViewController : SettingItemViewController
    {
        /// <summary>
        /// Working level edited by the four handlers; ApplyLevel stores a new instance built from
        /// it, so the setting item never holds this same reference.
        /// </summary>
        private VolumeProfileCustomColoringLevel level;
        /// <summary>
        /// Source of the numeric precision, increment, minimum, maximum and the WithRightColor
        /// flag.
        /// </summary>
        private readonly SettingItemClusterColoringLevel clusterColoringLevelItem;

        private CheckBoxViewController checkBox;
        private NumericViewController numeric;
        private ColorPickerViewController leftColorPicker;
        private ColorPickerViewController rightColorPicker;

        public SettingItemClusterColoringLevelsViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.냖냾(), parentId)
        {
            // A separate instance is created and filled through UpdateLevel from the setting's
            // value, so view edits reach the setting only through ApplyLevel.
            this.level = new VolumeProfileCustomColoringLevel();
            this.level.UpdateLevel(settingItem.Value as VolumeProfileCustomColoringLevel);

            // Direct cast, so a setting item of another type throws InvalidCastException here.
            this.clusterColoringLevelItem = (SettingItemClusterColoringLevel)this.SettingItem;

            // Each child's element id is this controller's ElementId plus its own suffix, so the
            // four ids differ from each other and from the root.
            this.checkBox = new CheckBoxViewController(bindedObject, this.ElementId + g.qf.너넆());
            this.numeric = new NumericViewController(bindedObject, this.ElementId + g.qf.냞냢());
            this.leftColorPicker = new ColorPickerViewController(bindedObject, this.ElementId + g.qf.냖낖());
            this.rightColorPicker = new ColorPickerViewController(bindedObject, this.ElementId + g.qf.냖넃());
        }   

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.checkBox?.Initialize();
            this.numeric?.Initialize();
            this.leftColorPicker?.Initialize();
            this.rightColorPicker?.Initialize();

            // Visibility comes from the item's WithRightColor flag and is set once at
            // initialization, not on every populate.
            this.rightColorPicker.Visible = this.clusterColoringLevelItem.WithRightColor;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.checkBox.Populate();
            this.checkBox.Checked = this.level.IsChecked;

            this.numeric.DecimalPlaces = this.clusterColoringLevelItem.NumericPrecision;
            this.numeric.Increment = this.clusterColoringLevelItem.Increment;
            // The level's double is converted to decimal; the conversion throws OverflowException
            // for NaN, infinity or values beyond decimal's range.
            this.numeric.Value = (decimal)this.level.Value;
            this.numeric.Minimum = this.clusterColoringLevelItem.Minimum;
            this.numeric.Maximum = this.clusterColoringLevelItem.Maximum;
            // Populate runs only after precision, increment, value and limits are all set.
            this.numeric.Populate();

            this.leftColorPicker.Populate();
            // The colours are assigned after each picker's Populate, unlike the numeric box whose
            // properties are set before its Populate.
            this.leftColorPicker.Color = this.level.LeftColor;

            this.rightColorPicker.Populate();
            this.rightColorPicker.Color = this.level.RightColor;

            // Runs last so that an unchecked level shows its three controls disabled.
            UpdateControlsEnability();
        }

        public override void Localize()
        {
            base.Localize();

            // Labels come from the level; a null or empty label leaves the picker's current text
            // unchanged.
            if (!string.IsNullOrEmpty(this.level.LeftColorLabel))
            {
                this.leftColorPicker.Text = loc._(this.level.LeftColorLabel, null, g.qf.냖냔());
            }

            if (!string.IsNullOrEmpty(this.level.RightColorLabel))
            {
                this.rightColorPicker.Text = loc._(this.level.RightColorLabel, null, g.qf.냖냔());
            }
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            // UnsubscribeEvents removes the same four handlers, so the two must stay in step.
            this.checkBox.ValueChanged += OnCheckedChanged;
            this.numeric.ValueChanged += OnNumericValueChanged;
            this.leftColorPicker.ValueChanged += OnLeftColorChanged;
            this.rightColorPicker.ValueChanged += OnRightColorChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.checkBox.ValueChanged -= OnCheckedChanged;
            this.numeric.ValueChanged -= OnNumericValueChanged;
            this.leftColorPicker.ValueChanged -= OnLeftColorChanged;
            this.rightColorPicker.ValueChanged -= OnRightColorChanged;
        }

        public override void Dispose()
        {
            // Children are disposed before the base controller.
            this.checkBox?.Dispose();
            this.numeric?.Dispose();
            this.leftColorPicker?.Dispose();
            this.rightColorPicker?.Dispose();

            base.Dispose();
        }

        private void OnRightColorChanged(ViewController sender)
        {
            // Every handler checks the working level and its source control for null before
            // writing.
            if(this.level != null && this.rightColorPicker != null)
            {
                this.level.RightColor = this.rightColorPicker.Color;
                this.ApplyLevel();
            }
        }

        private void OnLeftColorChanged(ViewController sender)
        {
            if (this.level != null && this.leftColorPicker != null)
            {
                this.level.LeftColor = this.leftColorPicker.Color;
                this.ApplyLevel();
            }
        }

        private void OnNumericValueChanged(ViewController sender)
        {
            if (this.level != null && this.numeric != null)
            {
                // Converts back from the numeric box's decimal to the level's double.
                this.level.Value = (double)this.numeric.Value;
                this.ApplyLevel();
            }
        }

        private void OnCheckedChanged(ViewController sender)
        {
            if (this.level != null && this.checkBox != null)
            {
                this.level.IsChecked = this.checkBox.Checked;
                // Enabled states are refreshed before ApplyLevel, so the controls match the new
                // flag before listeners are notified.
                this.UpdateControlsEnability();
                this.ApplyLevel();
            }
        }

        /// <summary>
        /// The check box itself is not touched here, so it stays usable and the user can turn the
        /// level back on.
        /// </summary>
        private void UpdateControlsEnability()
        {
            this.leftColorPicker.Enabled = this.level.IsChecked;
            this.numeric.Enabled = this.level.IsChecked;
            this.rightColorPicker.Enabled = this.level.IsChecked;
        }

        private void ApplyLevel()
        {
            var newLevel = new VolumeProfileCustomColoringLevel();
            newLevel.UpdateLevel(this.level);

            this.SettingItem.Value = newLevel;
            // Null is passed as the sender to the base notification.
            this.OnValueChanged(null);
        }
    }
}
