/*
 * Shows a setting as a radio switcher with localized labels. The switcher's Items and SelectedItem
 * are bound to the setting's Items and Value. Its labels and CSS classes are applied only in
 * OnPopulate. Switcher changes are passed on through OnValueChanged, and enabled state,
 * localization and disposal are forwarded to the switcher.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;

    public class SettingItemRadioLocalizedViewController : SettingItemViewController
    {
        /// <summary>
        /// These three classes reach the switcher only in OnPopulate, so they must be set before
        /// populate to take effect.
        /// </summary>
        private string comboRadioClass;
        private string leftRadioClass;
        private string rightRadioClass;

        private SettingItemRadioLocalized settingItemRadioLocalized;
        private RadioButtonSwitcherViewController radioButtonSwitcherViewController;

        public string ComboRadioClass { get => this.comboRadioClass; set => this.comboRadioClass = value; }

        public string LeftRadioClass { get => this.leftRadioClass; set => this.leftRadioClass = value; }

        public string RightRadioClass { get => this.rightRadioClass; set => this.rightRadioClass = value; }

        public SettingItemRadioLocalizedViewController(
            IHtmlBindable bindedObject,
            SettingItem settingItem,
            string parentId = null)
            : base(bindedObject, settingItem, GetTemplateId(nameof(SettingItemRadioLocalizedViewController)), parentId)
        {
            // This is null when the setting is not a SettingItemRadioLocalized. OnPopulate reads
            // its Items, so the setting must be of that type.
            this.settingItemRadioLocalized    = settingItem as SettingItemRadioLocalized;
            // The switcher uses this controller's own ElementId rather than a suffixed child id.
            this.radioButtonSwitcherViewController = new RadioButtonSwitcherViewController(bindedObject, this.ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.radioButtonSwitcherViewController.Initialize();
        }

        protected override void BindContext()
        {
            base.BindContext();
            // ApplyValue pushes the setting's current items into the switcher immediately.
            this.Bind(this.radioButtonSwitcherViewController, "Items", "Items")
                .ApplyValue();

            this.Bind(this.radioButtonSwitcherViewController, "SelectedItem", "Value")
                .ApplyValue();
        }

        protected override void OnPopulate()
        {
            // The switcher is populated first. Labels are then set by index, so label i is the
            // text of the setting's item i, and base.OnPopulate runs last.
            this.radioButtonSwitcherViewController.Populate();

            for (var i = 0; i < this.settingItemRadioLocalized.Items.Count; i++)
            {
                this.radioButtonSwitcherViewController.SetLabel(i, this.settingItemRadioLocalized.Items[i].Text);
            }

            this.radioButtonSwitcherViewController.ComboRadioClass = this.ComboRadioClass;
            this.radioButtonSwitcherViewController.LeftRadioClass = this.LeftRadioClass;
            this.radioButtonSwitcherViewController.RightRadioClass = this.RightRadioClass;

            base.OnPopulate();
        }

        /// <summary>
        /// The base implementation is not called here. Only the switcher's Enabled state follows
        /// this controller.
        /// </summary>
        protected override void UpdateEnability()
        {
            if (this.radioButtonSwitcherViewController != null)
            {
                this.radioButtonSwitcherViewController.Enabled = this.Enabled;
            }
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.radioButtonSwitcherViewController.ValueChanged += this.OnRadioButtonSwitcherViewControllerValueChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.radioButtonSwitcherViewController.ValueChanged -= this.OnRadioButtonSwitcherViewControllerValueChanged;
        }

        private void OnRadioButtonSwitcherViewControllerValueChanged(ViewController sender)
        {
            this.OnValueChanged();
        }

        public override void Dispose()
        {
            base.Dispose();
            // The setting reference is dropped before the switcher is disposed.
            this.settingItemRadioLocalized = null;
            this.radioButtonSwitcherViewController.Dispose();
        }

        public override void Localize()
        {
            base.Localize();

            this.radioButtonSwitcherViewController.Localize();
        }
    }
}
