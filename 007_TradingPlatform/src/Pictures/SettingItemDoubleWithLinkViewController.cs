/*
 * Shows a numeric double setting together with a clickable link under the same element id. At each
 * lifecycle step (initialize, bind, populate, subscribe, dispose), the child link controller with
 * id ElementId plus "_link" is handled right after the base number controller. A click on the link
 * runs the setting item's LinkAction, passing the setting item.
 */
using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace Pictures
{
    internal class SettingItemDoubleWithLinkViewController : SettingItemNumberViewController<double>
    {
		private SettingItemDoubleWithLink settingItemDoubleWithLink;
		private readonly LinkViewController linkViewController;

		public SettingItemDoubleWithLinkViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
			: base(bindedObject, settingItem, SettingItemType.DoubleWithLink, parentId)
		{
			// Uses as, so the field is null when the item is another type, and the click handler
			// then does nothing.
			settingItemDoubleWithLink = settingItem as SettingItemDoubleWithLink;
			linkViewController = new LinkViewController(bindedObject, ElementId + "_link");
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();

			linkViewController.Initialize();
		}

		protected override void BindContext()
		{
			base.BindContext();

			// Pairs the link's Text with the item's LinkText and applies it at once. Visible and
			// Enabled pair with the item properties of the same name.
			Bind(linkViewController, nameof(LinkViewController.Text), nameof(SettingItemDoubleWithLink.LinkText)).ApplyValue();
			Bind(linkViewController, nameof(LinkViewController.Visible));
			Bind(linkViewController, nameof(LinkViewController.Enabled));
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			linkViewController.Populate();
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();

			linkViewController.Click += linkViewController_Click;
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();

			linkViewController.Click -= linkViewController_Click;
		}

		public override void Dispose()
		{
			base.Dispose();

			linkViewController.Dispose();
			// Clearing the reference makes any click that arrives after disposal a no-op through
			// the null-conditional call.
			settingItemDoubleWithLink = null;
		}

		private void linkViewController_Click(object sender, EventArgs e)
		{
			settingItemDoubleWithLink?.LinkAction?.InvokeSafely(SettingItem);
		}
	}
}
