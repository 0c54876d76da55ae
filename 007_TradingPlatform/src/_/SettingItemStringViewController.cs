/*
 * Edits a string setting through a text box whose label and value are connected by data bindings
 * set up in BindContext. The label binding passes through a localizing converter and is kept in
 * LabelBinding. The second binding has no converter. A text box change only raises this
 * controller's value-changed notification; OnTextChanged writes nothing to the setting itself.
 */
namespace 냤
{
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.BusinessLayer.DataBinding.Converters;

    internal class SettingItemStringViewController : SettingItemViewController
    {
        private readonly TextBoxViewController textBox;

        public SettingItemStringViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
            : base(bindedObject, settingItem, g.qf.냖넍(), parentId)
        {
            var stringItem = settingItem as SettingItemString;
            // ApplyOnEachInput comes from the item when it is a SettingItemString; an item of any
            // other type gives false.
            this.textBox = new TextBoxViewController(bindedObject, ElementId, stringItem?.ApplyOnEachInput ?? false);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.textBox.Initialize();
        }

        protected override void BindContext()
        {
            base.BindContext();

            // StringToLocalizedStringConverter turns the bound string into localized text before
            // it reaches the text box label.
            this.LabelBinding = Bind(this.textBox, g.qf.냶냙(), g.qf.냶냲()).WithConvertor(new StringToLocalizedStringConverter()).ApplyValue();

            Bind(this.textBox, g.qf.냶냲(), g.qf.낰냮()).ApplyValue();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.textBox.Populate();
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
            OnValueChanged(null);
        }

        public override void Dispose()
        {
            // The base is disposed before the text box here, the reverse of the order used by the
            // symbol editor.
            base.Dispose();
            this.textBox.Dispose();
        }
    }
}
