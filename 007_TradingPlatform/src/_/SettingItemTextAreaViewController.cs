/*
 * Edits a text-area setting through a text box controller without data bindings. Populate and
 * Localize set the label from the setting's Text. Populate also copies the setting value into the
 * box. Each text change writes the box text back to the setting and then raises the change
 * notification.
 */
namespace 냤
{
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.BusinessLayer;

    internal class SettingItemTextAreaViewController : SettingItemViewController
    {
        private SettingItemTextArea textAreaItem;
        private TextBoxViewController textBox;

        public SettingItemTextAreaViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.냖낞(), parentId)
        {
            // Unlike the string editor, the result of this cast is not null-checked: the item must
            // be a SettingItemTextArea, because ApplyOnEachInput is read from it on the next line.
            this.textAreaItem = settingItem as SettingItemTextArea;
            this.textBox = new TextBoxViewController(bindedObject, ElementId, this.textAreaItem.ApplyOnEachInput);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.textBox.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.textBox.Populate();

            this.textBox.Label = loc._(this.SettingItem.Text
                , null
                , g.qf.냖낮());
            // A setting value that is not a string shows as null text because of the 'as' cast.
            this.textBox.Text = SettingItem.Value as string;
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.textBox.ValueChanged += new ViewControllerValueChangedHandler(OnTextChanged);
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.textBox.ValueChanged -= new ViewControllerValueChangedHandler(OnTextChanged);
        }

        private void OnTextChanged(ViewController sender)
        {
            // The setting is written before notifying, so listeners read the new text from the
            // setting item.
            SettingItem.Value = this.textBox.Text;
            OnValueChanged(null);
        }

        public override void Localize()
        {
            base.Localize();
            this.textBox.Label = loc._(this.SettingItem.Text
                , null
                , g.qf.냖낮());
        }

        public override void Dispose()
        {
            base.Dispose();
            this.textBox.Dispose();
        }
    }
}
