/*
 * Shows a read-only string setting as a label that shares this element id. The label's Text shows
 * the item's Value as a string and falls back to the item's Text when that string is null or
 * empty. Three bindings attach localization and string conversion to the label.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Converters;

namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    internal class SettingItemStringViewController : SettingItemViewController
    {
        private readonly LabelViewController labelViewController;

        public SettingItemStringViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
			: base(bindedObject, settingItem, SettingItemType.String, parentId)
		{
            labelViewController = new LabelViewController(bindedObject, ElementId);
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            labelViewController.Initialize();
        }

        protected override void BindContext()
        {
            base.BindContext();

			// The binding that pairs the names Text and Label goes through the localizing
			// converter and is kept in LabelBinding.
			LabelBinding = Bind(labelViewController, nameof(SettingItem.Text), nameof(LabelViewController.Label)).WithConvertor(new StringToLocalizedStringConverter()).ApplyValue();
			Bind(labelViewController, nameof(LabelViewController.Label)).WithConvertor(new SettingItemToStringConverter()).ApplyValue();
			Bind(labelViewController, nameof(LabelViewController.Label), nameof(SettingItem.Value)).WithConvertor(new SettingItemToStringConverter()).ApplyValue();
        }

		protected override void OnPopulate()
        {
			base.OnPopulate();

            labelViewController.Populate();
            // For example, a null or empty value shows the item's Text, while a value of 5 shows
            // "5".
            labelViewController.Text = string.IsNullOrEmpty(SettingItem.Value?.ToString()) ? SettingItem.Text : SettingItem.Value.ToString();
        }
    }
}
