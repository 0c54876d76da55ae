/*
 * A dropdown setting that reuses SettingItemSelectorViewController with its own template. It swaps
 * both value converters for SelectItem-based ones, so the setting's items and value map to combo
 * items from SelectItem data.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    class SettingItemMultiSelectorViewController : SettingItemSelectorViewController
    {
        public SettingItemMultiSelectorViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
           : base(bindedObject, settingItem, GetTemplateId(nameof(SettingItemMultiSelectorViewController)), parentId)
        {
        }

        /// <summary>
        /// The base class calls this while binding Items, so overriding it changes only the
        /// conversion and not the binding.
        /// </summary>
        protected override IBindingValueConverter StringCollectionToItemCollectionConverter()
        {
            return new Converters.SelectItemCollectionComboItemCollectionConverter();
        }

        protected override IBindingValueConverter StringToItemConverter()
        {
            return new Converters.SelectItemComboItemConverter();
        }
    }
}
