/*
 * Edits a PairColor setting with two color pickers, an optional master checkbox and a per-color
 * enable checkbox. Each child is addressed by this controller's element id plus a resource suffix.
 * OnPopulate copies the pair and the SettingItemPairColor flags into the children and decides
 * which pickers are enabled. The change handlers then write user edits into the cached pairColor,
 * reassign it to SettingItem.Value and call OnValueChanged. lastColor1 and lastColor2 keep the
 * last colors picked while enabled, so switching an enable checkbox back on can restore them.
 * UpdateEnability is empty, leaving picker enablement to these flags and handlers.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding.Converters;
using TradingPlatform.PresentationLayer.Helpers;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    internal class SettingItemPairColorViewController : SettingItemViewController
    {
        /// <summary>
        /// Taken from SettingItem.Value in the constructor. Every handler edits it and then assigns
        /// it back to SettingItem.Value.
        /// </summary>
        private PairColor pairColor;
        private SettingItemPairColor settingItemPairColor;
        private readonly CheckBoxViewController checkBox;
        private readonly ColorPickerViewController color1Picker;
        private readonly ColorPickerViewController color2Picker;
        private readonly CheckBoxViewController color1EnableCheckBox;
        private readonly CheckBoxViewController color2EnableCheckBox;
        /// <summary>
        /// These hold the last colors chosen while each picker was enabled. They start as default
        /// Color, which equals Color.Empty, until such a pick happens.
        /// </summary>
        private Color lastColor1;
        private Color lastColor2;
        
        public SettingItemPairColorViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null) : base(bindedObject, settingItem, Resources.Template_PairColor, parentId)
        {
            // Both casts throw InvalidCastException if the item or its value is of another type.
            this.pairColor = (PairColor) this.SettingItem.Value;
            this.settingItemPairColor = (SettingItemPairColor) this.SettingItem;
            // Each child id is ElementId plus a suffix from Resources, so every sub-control
            // targets its own HTML element.
            this.checkBox = new CheckBoxViewController(bindedObject, this.ElementId + Resources.NameSuffix_Checkbox);
            this.color1Picker = new ColorPickerViewController(bindedObject, this.ElementId + Resources.Id_HtmlPairColor_Color1);
            this.color2Picker = new ColorPickerViewController(bindedObject, this.ElementId + Resources.Id_HtmlPairColor_Color2);
            this.color1EnableCheckBox = new CheckBoxViewController(bindedObject, this.ElementId + Resources.Id_HtmlPairColor_Color1Enable);
            this.color2EnableCheckBox = new CheckBoxViewController(bindedObject, this.ElementId + Resources.Id_HtmlPairColor_Color2Enable);
        }
        
        protected override void OnInitialize()
        {
            base.OnInitialize();
            
            this.checkBox.Initialize();
            // The master checkbox is given empty label text.
            this.checkBox.Label = string.Empty;
            this.color1Picker.Initialize();
            this.color2Picker.Initialize();
            this.color1EnableCheckBox.Initialize();
            this.color2EnableCheckBox.Initialize();
        }
        
        protected override void OnPopulate()
        {
            base.OnPopulate();
            
            this.color1Picker.Populate();
            this.color2Picker.Populate();
            this.color1Picker.Color = this.pairColor.Color1;
            this.color2Picker.Color = this.pairColor.Color2;
            
            this.checkBox.Visible = this.settingItemPairColor.WithCheckBox;
            this.checkBox.Checked = this.settingItemPairColor.Checked;
            
            this.color1EnableCheckBox.Visible = this.settingItemPairColor.AllowDisableColor1;
            // When color 1 may be disabled, an empty Color1 means disabled: an Empty Color1 leaves
            // the enable box unchecked and the picker disabled. Otherwise, with a master checkbox
            // the picker follows its Checked state. With neither flag, Enabled is left untouched.
            if (this.settingItemPairColor.AllowDisableColor1)
            {
                this.color1EnableCheckBox.Checked = !this.pairColor.Color1.IsEmpty;
                this.color1Picker.Enabled = this.color1EnableCheckBox.Checked;
            }
            else if (this.settingItemPairColor.WithCheckBox)
            {
                this.color1Picker.Enabled = this.settingItemPairColor.Checked;
            }
            
            // The color 1 title element is shown only when color 1 can be disabled.
            this.BindedObject.UpdateHtml(this.ElementId + Resources.NameSuffix_Color1Title, HtmlAction.SetVisible, this.settingItemPairColor.AllowDisableColor1 ? (object) true : false);
            
            this.color1EnableCheckBox.Populate();
            // The class named by Class_PasswordViewControllerName is removed from the picker when
            // color 1 can be disabled, and added when it cannot.
            if (this.settingItemPairColor.AllowDisableColor1)
                this.color1Picker.RemoveClass(Resources.Class_PasswordViewControllerName);
            else
                this.color1Picker.AddClass(Resources.Class_PasswordViewControllerName);
            
            this.color2EnableCheckBox.Visible = this.settingItemPairColor.AllowDisableColor2;
            // Color 2 follows the same rules as color 1, driven by AllowDisableColor2 and Color2.
            if (this.settingItemPairColor.AllowDisableColor2)
            {
                this.color2EnableCheckBox.Checked = !this.pairColor.Color2.IsEmpty;
                this.color2Picker.Enabled = this.color2EnableCheckBox.Checked;
            }
            else if (this.settingItemPairColor.WithCheckBox)
            {
                this.color2Picker.Enabled = this.settingItemPairColor.Checked;
            }
            
            this.BindedObject.UpdateHtml(this.ElementId + Resources.NameSuffix_Color2Title, HtmlAction.SetVisible, this.settingItemPairColor.AllowDisableColor2 ? (object) true : false);
            
            this.color2EnableCheckBox.Populate();
        }
        
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.color1Picker.ValueChanged += this.OnColor1Changed;
            this.color2Picker.ValueChanged += this.OnColor2Changed;
            this.checkBox.ValueChanged += this.OnCheckBoxChanged;
            this.color1EnableCheckBox.ValueChanged += this.OnColor1EnableChanged;
            this.color2EnableCheckBox.ValueChanged += this.OnColor2EnableChanged;
        }
        
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.color1Picker.ValueChanged -= this.OnColor1Changed;
            this.color2Picker.ValueChanged -= this.OnColor2Changed;
            this.checkBox.ValueChanged -= this.OnCheckBoxChanged;
            this.color1EnableCheckBox.ValueChanged -= this.OnColor1EnableChanged;
            this.color2EnableCheckBox.ValueChanged -= this.OnColor2EnableChanged;
        }
        
        public override void Localize()
        {
            base.Localize();
            // Only the first picker receives the setting's text as its label. Both pickers get the
            // pair's Text1 and Text2, run through @_.
            this.color1Picker.Label = this.SettingItem.Text.@_();
            this.color1Picker.Text = this.pairColor.Text1.@_();
            this.color2Picker.Text = this.pairColor.Text2.@_();
        }
        
        private void OnColor1Changed(ViewController sender)
        {
            this.pairColor.Color1 = this.color1Picker.Color;
            this.SettingItem.Value = this.pairColor;
            this.OnValueChanged();
            // The color is recorded only while the picker is enabled. The disable handler turns
            // Enabled off before clearing the color, so the Empty it sets is never remembered
            // here.
            if (this.color1Picker.Enabled)
                this.lastColor1 = this.color1Picker.Color;
        }
        
        private void OnColor2Changed(ViewController sender)
        {
            this.pairColor.Color2 = this.color2Picker.Color;
            this.SettingItem.Value = this.pairColor;
            this.OnValueChanged();
            if (this.color2Picker.Enabled)
                this.lastColor2 = this.color2Picker.Color;
        }
        
        private void OnCheckBoxChanged(ViewController sender)
        {
            // The flag is stored even without WithCheckBox. Only with WithCheckBox do both pickers
            // follow it, and then it overrides whatever the enable checkboxes set.
            this.settingItemPairColor.Checked = this.checkBox.Checked;
            if (this.settingItemPairColor.WithCheckBox)
            {
                this.color1Picker.Enabled = this.settingItemPairColor.Checked;
                this.color2Picker.Enabled = this.settingItemPairColor.Checked;
            }
            
            this.OnValueChanged();
        }
        
        /// <summary>
        /// The override has no body, so base enablement changes do nothing here; picker state comes
        /// only from OnPopulate and the handlers.
        /// </summary>
        protected override void UpdateEnability()
        {
        }
        
        protected override void UpdateVisibility()
        {
            // Shows or hides the element whose id is ElementId according to Visible.
            this.BindedObject.UpdateHtml(this.ElementId, this.Visible ? HtmlAction.Show : HtmlAction.Hide);
        }
        
        private void OnColor1EnableChanged(ViewController sender)
        {
            // Re-enabling restores lastColor1, which is still Color.Empty if no color was picked
            // while enabled. Disabling turns the picker off before clearing it and stores Empty in
            // the pair.
            if (this.color1EnableCheckBox.Checked)
            {
                this.color1Picker.Color = this.lastColor1;
                this.color1Picker.Enabled = true;
            }
            else
            {
                this.color1Picker.Enabled = false;
                this.color1Picker.Color = Color.Empty;
                this.pairColor.Color1 = Color.Empty;
            }
            
            // The pair is written back in both branches so the setting holds the new value before
            // OnValueChanged runs.
            this.SettingItem.Value = this.pairColor;
            this.OnValueChanged();
        }
        
        private void OnColor2EnableChanged(ViewController sender)
        {
            // The enable and disable steps mirror OnColor1EnableChanged, using lastColor2 and
            // Color2.
            if (this.color2EnableCheckBox.Checked)
            {
                this.color2Picker.Color = this.lastColor2;
                this.color2Picker.Enabled = true;
            }
            else
            {
                this.color2Picker.Enabled = false;
                this.color2Picker.Color = Color.Empty;
                this.pairColor.Color2 = Color.Empty;
            }
            
            this.SettingItem.Value = this.pairColor;
            this.OnValueChanged();
        }
    }
}
