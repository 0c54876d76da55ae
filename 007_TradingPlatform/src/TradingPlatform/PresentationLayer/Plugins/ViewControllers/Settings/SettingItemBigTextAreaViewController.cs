/*
 * Edits a string setting in a large text box bound to the setting, with a help link and a
 * description label below it. Populate copies the item's text, value, help-link title and
 * description into the controls, and Localize replaces those three captions with localized text.
 * Editing the text writes the box's content back to the setting and raises the value-changed
 * notification. Clicking the link opens the item's help link in an external browser.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Settings
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    /// <summary>
    /// Represents UI element with simple big text area. 
    /// </summary>
    internal class SettingItemBigTextAreaViewController : SettingItemViewController
    {
        private SettingItemBigTextArea bigTextAreaItem;
        private BigTextBoxViewController textBox;
        private LinkViewController helpLink;
        private LabelViewController descriptionLabel;

        public SettingItemBigTextAreaViewController(IHtmlBindable bindedObject, TradingPlatform.BusinessLayer.SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.냖냃(), parentId)
        {
            // Cast with as, so an item of another type yields null; the help-link title and
            // address are read from this field.
            this.bigTextAreaItem = settingItem as SettingItemBigTextArea;

            // The text box uses ElementId itself, falling back to a fixed id only when ElementId
            // is null; the link and label append suffixes.
            this.textBox = new BigTextBoxViewController(bindedObject, ElementId ?? g.qf.냐());
            this.helpLink = new LinkViewController(bindedObject, ElementId + g.qf.냶낧());
            this.descriptionLabel = new LabelViewController(bindedObject, ElementId + g.qf.냖냒());
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.textBox.Initialize();
            this.helpLink.Initialize();
            this.descriptionLabel.Initialize();
        }

        protected override void BindContext()
        {
            base.BindContext();
            // Binds the text box to one property of the setting and pushes the current value into
            // it.
            this.Bind(this.textBox, g.qf.냶냏()).ApplyValue();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.textBox.Populate();
            this.helpLink.Populate();

            this.textBox.Label = this.SettingItem.Text;
            // Cast with as, so a value that is not a string shows as null text.
            this.textBox.Text = this.SettingItem.Value as string;
            this.helpLink.Text = this.bigTextAreaItem.HelpLinkTitle;
            this.descriptionLabel.Label = this.SettingItem.Description;
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.textBox.ValueChanged += OnTextChanged;
            this.helpLink.Click += OnHelpLinkClick;  
        }        

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.textBox.ValueChanged -= OnTextChanged;
            this.helpLink.Click -= OnHelpLinkClick;
        }

        private void OnTextChanged(ViewController sender)
        {
            // The setting value is also written directly on each edit, then listeners are
            // notified.
            this.SettingItem.Value = this.textBox.Text;
            this.OnValueChanged(null);
        }

        private void OnHelpLinkClick(object sender, EventArgs e)
        {
            // The item's help-link address is passed to the environment unchanged.
            Application.Instance.Environment.OpenInExternalBrowser(this.bigTextAreaItem.HelpLink);
        }

        public override void Localize()
        {
            base.Localize();
            // All three captions use the same localization context argument.
            this.textBox.Label = loc._(this.SettingItem.Text, null, g.qf.냖넇());
            this.helpLink.Text = loc._(this.bigTextAreaItem.HelpLinkTitle, null, g.qf.냖넇());
            this.descriptionLabel.Label = loc._(this.SettingItem.Description, null, g.qf.냖넇());
        }

        public override void Dispose()
        {
            // Here the base is disposed first and the children afterwards, the reverse of the
            // cluster-level controller.
            base.Dispose();

            this.textBox?.Dispose();
            this.helpLink?.Dispose();
            this.descriptionLabel?.Dispose();   
        }
    }
}
