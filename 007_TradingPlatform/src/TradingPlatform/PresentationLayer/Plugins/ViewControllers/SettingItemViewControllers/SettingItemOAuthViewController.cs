/*
 * Adds a checkbox to the generic setting-item view that edits the UseSavedTokens flag of the
 * OAuthResult held in the setting's Value. The checkbox is created in the constructor. It is then
 * initialized, populated and subscribed alongside the base lifecycle overrides. Each toggle writes
 * straight into that OAuthResult and then raises the base value-changed notification.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using loc = TradingPlatform.BusinessLayer.loc;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.SettingItemViewControllers
{
    public class SettingItemOAuthViewController : SettingItemViewController
    {
        private readonly CheckBoxViewController useSavedTokensCheckBox;

        public SettingItemOAuthViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId)
            : base(bindedObject, settingItem, g.qf.냞낙(), parentId)
        {
            useSavedTokensCheckBox = new CheckBoxViewController(BindedObject, ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            useSavedTokensCheckBox.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            useSavedTokensCheckBox.Populate();
            // The cast assumes Value is an OAuthResult: any other type throws InvalidCastException
            // here, and a null Value throws NullReferenceException on the property read.
            useSavedTokensCheckBox.Checked = ((OAuthResult)SettingItem.Value).UseSavedTokens;
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            useSavedTokensCheckBox.ValueChanged += OnUseSavedTokensChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            useSavedTokensCheckBox.ValueChanged -= OnUseSavedTokensChanged;
        }

        private void OnUseSavedTokensChanged(ViewController sender)
        {
            ((OAuthResult)SettingItem.Value).UseSavedTokens = useSavedTokensCheckBox.Checked;
            // The flag is changed on the existing OAuthResult and Value is never reassigned, so
            // this call is what tells listeners the setting changed.
            OnValueChanged(null);
        }

        protected override void UpdateEnability()
        {
            // The base constructor runs before this class assigns the checkbox, so a call that
            // reaches here during base construction finds the field still null.
            if (useSavedTokensCheckBox != null)
                useSavedTokensCheckBox.Enabled = Enabled;
        }

        public override void Localize()
        {
            base.Localize();
            useSavedTokensCheckBox.Label = loc._(g.qf.냄냗(), null, g.qf.냄냿());
        }

        public override void Dispose()
        {
            base.Dispose();
            useSavedTokensCheckBox.Dispose();
        }
    }
}
