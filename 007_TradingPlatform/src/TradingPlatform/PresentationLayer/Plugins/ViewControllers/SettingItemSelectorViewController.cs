/*
 * Edits a setting through a dropdown. The label text, item list and selected value are bound to
 * the setting's Text, Items and Value, each through a converter. Subclasses change how items and
 * values map by overriding the two virtual converter factories, while the binding and event wiring
 * stay here. Enabled state also toggles a "disabled" CSS class on the main element.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.BusinessLayer.DataBinding.Converters;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers.Converters;

    class SettingItemSelectorViewController : SettingItemViewController
    {
        /// <summary>
        /// The field is private protected, so only subclasses in this assembly can reach the
        /// dropdown.
        /// </summary>
        private protected readonly DropDownViewController comboBoxController;

        public SettingItemSelectorViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null):
            this(bindedObject, settingItem, GetTemplateId(nameof(SettingItemSelectorViewController)), parentId)
        {
        }

        /// <summary>
        /// Subclasses enter through this constructor to supply their own template while keeping the
        /// same dropdown on this controller's ElementId.
        /// </summary>
        protected SettingItemSelectorViewController(IHtmlBindable bindedObject, SettingItem settingItem, string template, string parentId = null)
            : base(bindedObject, settingItem, template, parentId)
        {
            this.comboBoxController = new DropDownViewController(bindedObject, this.ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.comboBoxController.Initialize();
        }

        protected override void BindContext()
        {
            base.BindContext();
            // The label binding is kept in LabelBinding. It passes the setting's Text through
            // StringToLocalizedStringConverter.
            this.LabelBinding = this.Bind(this.comboBoxController, "LocalizedText", "Text")
                .WithConvertor(new StringToLocalizedStringConverter())
                .ApplyValue();

            this.Bind(this.comboBoxController, "Items", "Items")
                .WithConvertor(this.StringCollectionToItemCollectionConverter())
                .ApplyValue();

            // The selected item is bound to the setting's Value through the converter from
            // StringToItemConverter.
            this.Bind(this.comboBoxController, "SelectedItem", "Value")
                .WithConvertor(this.StringToItemConverter())
                .ApplyValue();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.comboBoxController.Populate();
        }

        protected override void UpdateEnability()
        {
            if (this.comboBoxController != null)
            {
                this.comboBoxController.Enabled = this.Enabled;
            }

            // When the setting is enabled the class is removed, and when it is disabled the class
            // is added.
            this.BindedObject.UpdateHtml(this.MainElementId, this.Enabled ? HtmlAction.RemoveClass : HtmlAction.AddClass, "disabled");
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.comboBoxController.ValueChanged += this.idComboValueChanged;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.comboBoxController.ValueChanged -= this.idComboValueChanged;
        }

        /// <summary>
        /// Any dropdown change is reported as a change of this setting.
        /// </summary>
        private void idComboValueChanged(ViewController sender)
        {
            this.OnValueChanged();
        }

        public override void Localize()
        {
            base.Localize();
            this.comboBoxController.Localize();
        }

        public override void Dispose()
        {
            base.Dispose();
            this.comboBoxController.Dispose();
        }

        /// <summary>
        /// This factory is virtual so that subclasses such as the multi-selector can map item
        /// collections differently. By default strings become combo items.
        /// </summary>
        protected virtual IBindingValueConverter StringCollectionToItemCollectionConverter()
        {
            return new StringCollectionComboItemCollectionConverter();
        }

        protected virtual IBindingValueConverter StringToItemConverter()
        {
            return new StringComboItemConverter();
        }
    }
}
