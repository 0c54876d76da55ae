/*
 * Edits a colour setting through a colour picker bound to the setting, with an optional leading
 * check box (WithCheckBox) and an optional enable-colour check box (AllowDisableColor). The picker
 * is bound in BindContext; its change handler raises the value-changed notification and remembers
 * the colour while the picker is enabled. When disabling is allowed, an empty Color means "no
 * colour": clearing the enable box disables the picker and stores Color.Empty, and checking it
 * restores the remembered colour. The leading check box writes the item's Checked flag and, when
 * shown, controls whether the picker is enabled.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.BusinessLayer.DataBinding.Converters;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>
    ///     Represents ViewController of <see cref="SettingItemColor"/>.
    /// </summary>
    public class SettingItemColorViewController : SettingItemViewController
    {
        /// <summary>
        /// Leading check box; it is visible only when the item has WithCheckBox, but its state is
        /// always written to the item's Checked flag.
        /// </summary>
        private CheckBoxViewController checkBox;
        private ColorPickerViewController colorPicker;
        private SettingItemColor colorItem;
        /// <summary>
        /// Check box that turns the colour on or off; visible only when the item has
        /// AllowDisableColor.
        /// </summary>
        private CheckBoxViewController enableColorCheckBox;
        /// <summary>
        /// Remembers the last colour chosen while the picker was enabled, so re-enabling restores
        /// it; it starts from the loaded setting value.
        /// </summary>
        private Color lastColor;

        public SettingItemColorViewController(
            IHtmlBindable bindedObject,
            SettingItem settingItem,
            string parentId = null)
            : base(bindedObject, settingItem, g.qf.냎낗(), parentId)
        {
            this.checkBox = new CheckBoxViewController( BindedObject, ElementId + g.qf.너넆());
            // The picker uses ElementId itself, while both check boxes append suffixes.
            this.colorPicker = new ColorPickerViewController(bindedObject, ElementId);
            this.colorItem = (SettingItemColor)settingItem;
            this.enableColorCheckBox = new CheckBoxViewController(bindedObject, ElementId + g.qf.냖냦());
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.checkBox.Initialize();
            // The label starts empty; OnPopulate sets it to the item text when WithCheckBox is
            // true, and Localize later replaces it with the localized text.
            this.checkBox.Label = string.Empty;

            this.colorPicker.Initialize();

            this.enableColorCheckBox.Initialize();
        }

        protected override void BindContext()
        {
            base.BindContext();
            // color value
            this.Bind(this.colorPicker, g.qf.냎낗(), g.qf.낰냮()).ApplyValue();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.checkBox.Populate();

            this.colorPicker.Populate();

            this.checkBox.Visible = this.colorItem.WithCheckBox;
            this.checkBox.Checked = this.colorItem.Checked;

            if (this.colorItem.WithCheckBox)
            {
                this.checkBox.Label = this.colorItem.Text;
                // Shows an extra element next to the check box, found by the root id plus a
                // suffix.
                this.BindedObject.UpdateHtml(this.ElementId + g.qf.냎냎(), HtmlAction.SetVisible, g.qf.냕냏());
            }

            this.enableColorCheckBox.Visible = this.colorItem.AllowDisableColor;
            if (this.colorItem.AllowDisableColor)
            {
                // Direct cast, so a value that is not a Color throws. For example, a loaded
                // Color.Empty leaves the enable box unchecked and the picker disabled.
                this.lastColor = (Color)this.colorItem.Value;
                this.enableColorCheckBox.Checked = !this.lastColor.IsEmpty;
                this.colorPicker.Enabled = this.enableColorCheckBox.Checked;
            }

            // The same element's visibility is set in both cases, to one of two values chosen by
            // AllowDisableColor.
            this.BindedObject.UpdateHtml(this.ElementId + g.qf.냖냳(), HtmlAction.SetVisible, this.colorItem.AllowDisableColor ? g.qf.냕냲() : g.qf.냕냏());
            this.enableColorCheckBox.Populate();

            // A CSS class is removed from the picker when disabling is allowed and added when it
            // is not.
            if (this.colorItem.AllowDisableColor)
            {
                this.colorPicker.RemoveClass(g.qf.냖넋());
            }
            else
            {
                this.colorPicker.AddClass(g.qf.냖넋());
            }
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.colorPicker.ValueChanged += this.OnColorChanged;
            this.checkBox.ValueChanged += this.OnCheckBoxValueChanged;
            this.enableColorCheckBox.ValueChanged += this.OnEnableColorChanged;
        }

        private void OnCheckBoxValueChanged(ViewController sender)
        {
            // The flag is written straight to the item rather than through a binding; the picker's
            // enabled state follows it only when the check box is shown.
            this.colorItem.Checked = this.checkBox.Checked;

            if (this.colorItem.WithCheckBox)
            {
                this.colorPicker.Enabled = this.colorItem.Checked;
            }

           
            this.OnValueChanged(null);
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.colorPicker.ValueChanged -= this.OnColorChanged;
            this.checkBox.ValueChanged -= this.OnCheckBoxValueChanged;
            this.enableColorCheckBox.ValueChanged -= this.OnEnableColorChanged;
        }


        protected override void UpdateEnability()
        {
            base.UpdateEnability();

            if (this.colorPicker != null)
            {
                // The picker simply mirrors the controller's Enabled value.
                this.colorPicker.Enabled = this.Enabled;
            }
        }

        public override void Localize()
        {
            base.Localize();

            // All three captions are localized with the same context argument.
            this.checkBox.Label = loc._(this.colorItem.Text, null, g.qf.냖냍());
            this.colorPicker.Label = loc._(this.colorItem.Text, null, g.qf.냖냍());
            this.colorPicker.Text = loc._(this.colorItem.ColorText, null, g.qf.냖냍());
        }

        public override void Dispose()
        {
            base.Dispose();
            this.colorPicker.Dispose();
            this.colorItem = null;
        }

        private void OnColorChanged(ViewController sender)
        {
            // The notification is raised first, before the remembered colour is updated.
            this.OnValueChanged(null);

            // Only colours chosen while the picker is enabled are remembered, so the Color.Empty
            // set during disabling cannot overwrite lastColor.
            if (this.colorPicker.Enabled)
            {
                this.lastColor = this.colorPicker.Color;
            }
        }

        /// <summary>
        /// Disabling stores Color.Empty as the setting value; enabling restores lastColor, which is
        /// Empty if no colour was ever picked or loaded.
        /// </summary>
        private void OnEnableColorChanged(ViewController sender)
        {
            if (this.enableColorCheckBox.Checked)
            {
                this.colorPicker.Color = this.lastColor;
                this.colorPicker.Enabled = true;
            }
            else
            {
                // The picker is disabled before its colour is cleared, so if that assignment
                // raises ValueChanged, OnColorChanged skips updating lastColor.
                this.colorPicker.Enabled = false;
                this.colorPicker.Color = Color.Empty;
            }

            // The setting value is assigned explicitly from the picker in both branches, then
            // listeners are notified.
            this.SettingItem.Value = this.colorPicker.Color;
            this.OnValueChanged(null);
        }
    }
}
