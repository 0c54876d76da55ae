/*
 * Edits a password setting through a PasswordViewController on this controller's element id. The
 * setting's value is kept as a PasswordHolder carrying password text, a save-password flag and a
 * recover URL. OnPopulate copies the holder into the control. The two change handlers write the
 * text and the save flag back, creating a holder on the first edit if the value is still null, and
 * then call OnValueChanged.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    internal class SettingItemPasswordViewController : SettingItemViewController
    {
        private SettingItemPassword settingItemPassword;
        private readonly PasswordViewController passwordViewController;
        
        public SettingItemPasswordViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null) : base(bindedObject, settingItem, Resources.Template_Password, parentId)
        {
            this.settingItemPassword = this.SettingItem as SettingItemPassword;
            this.passwordViewController = new PasswordViewController(bindedObject, this.ElementId);
        }
        
        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.passwordViewController.Initialize();
        }
        
        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.passwordViewController.Populate();
            // The label is set after Populate. The holder fields are copied only when Value is a
            // PasswordHolder; otherwise the control keeps what Populate gave it.
            this.passwordViewController.Label = this.SettingItem.Text.@_();
            var passwordHolder = this.settingItemPassword.Value as PasswordHolder;
            if (passwordHolder == null)
                return;
            this.passwordViewController.Text = passwordHolder.Password;
            this.passwordViewController.SavePassword = passwordHolder.SavePassword;
            this.passwordViewController.RecoverUrl = passwordHolder.RecoverUrl;
        }
        
        private void OnPasswordChanged(ViewController sender)
        {
            // On a first edit with no value, a holder is created with a null password and the
            // control's current save flag, and then the typed text is stored. For example, typing
            // into an empty setting yields a holder with that text and the flag as shown.
            if (this.settingItemPassword.Value == null)
                this.settingItemPassword.Value = new PasswordHolder(null, this.passwordViewController.SavePassword);
            ((PasswordHolder) this.settingItemPassword.Value).Password = this.passwordViewController.Text;
            this.OnValueChanged();
        }
        
        private void OnSavePasswordChanged(ViewController sender)
        {
            // This uses the same lazy creation as OnPasswordChanged, so the save flag can be
            // stored before any password is typed.
            if (this.settingItemPassword.Value == null)
                this.settingItemPassword.Value = new PasswordHolder(null, this.passwordViewController.SavePassword);
            ((PasswordHolder) this.settingItemPassword.Value).SavePassword = this.passwordViewController.SavePassword;
            this.OnValueChanged();
        }
        
        protected override void UpdateEnability()
        {
            // Returns while the inner control is null; otherwise it mirrors this controller's
            // Enabled state onto it.
            if (this.passwordViewController == null)
                return;
            this.passwordViewController.Enabled = this.Enabled;
        }
        
        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.passwordViewController.ValueChanged += this.OnPasswordChanged;
            // Two inner events are wired, text changes and save-flag changes, and
            // UnsubscribeEvents removes both again.
            this.passwordViewController.SavePasswordChanged += this.OnSavePasswordChanged;
        }
        
        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.passwordViewController.ValueChanged -= this.OnPasswordChanged;
            this.passwordViewController.SavePasswordChanged -= this.OnSavePasswordChanged;
        }
        
        public override void Localize()
        {
            base.Localize();
            this.passwordViewController.Localize();
            // The label is reassigned from the setting text after the inner control has localized
            // itself.
            this.passwordViewController.Label = this.SettingItem.Text.@_();
        }
        
        public override void Dispose()
        {
            base.Dispose();
            this.settingItemPassword = null;
            this.passwordViewController.Dispose();
        }
    }
}
