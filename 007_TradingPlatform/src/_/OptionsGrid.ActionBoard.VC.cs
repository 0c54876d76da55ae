/*
 * Renders an iconed action setting as one button. The setting's icon type picks a CSS class for
 * the button, and a click runs the setting's value when that value is a SettingItemActionDelegate.
 */
namespace 냤

{
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
	using System;
	using System.Collections.Generic;
	using TradingPlatform.BusinessLayer;

	internal sealed class ActionBoardViewController : SettingItemViewController
	{
		#region Constants

		/// <summary>
		/// Icon types missing from this map leave the button's class unchanged in OnInitialize.
		/// </summary>
		private static readonly Dictionary<SettingItemIconedActionType, string> IconNames = new()
		{
			[SettingItemIconedActionType.Send] = "nasdaq",
			[SettingItemIconedActionType.Cancel] = "cancel"
		};

		#endregion Constants

		private TradingPlatform.BusinessLayer.SettingItemIconedAction settingItem;

		private TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController buttonViewController;

		public ActionBoardViewController(TradingPlatform.PresentationLayer.Plugins.IHtmlBindable bindable, TradingPlatform.BusinessLayer.SettingItem item, string parentId = null)
			: base(bindable, item, "action_board", parentId)
		{
			// The item is cast with as, so settingItem is null when the item is a different
			// SettingItem type.
			this.settingItem = item as SettingItemIconedAction;
			// The button shares this controller's ElementId, while the icon class is set on
			// ElementId plus "button".
			this.buttonViewController = new TradingPlatform.PresentationLayer.Plugins.ViewControllers.ButtonViewController(bindable, ElementId);
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();

			buttonViewController.Initialize();

			if (IconNames.TryGetValue(settingItem.IconType, out string iconName))
			{
				BindedObject.UpdateHtml(ElementId + "button", HtmlAction.SetClass, iconName);
			}
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			buttonViewController.Populate();
		}

		protected override void SubscribeEvents()
		{
			base.SubscribeEvents();

			buttonViewController.Click += OnButtonClick;
		}

		protected override void UnsubscribeEvents()
		{
			base.UnsubscribeEvents();

			buttonViewController.Click -= OnButtonClick;
		}

		protected override void UpdateEnability()
		{
			// UpdateEnability does nothing while the button field is still null, that is, before
			// the constructor assigns it.
			if (buttonViewController != null)
			{
				buttonViewController.Enabled = Enabled;
			}
		}

		public override void Dispose()
		{
			base.Dispose();

			buttonViewController.Dispose();
			settingItem = null;
		}

		private void OnButtonClick(object sender, EventArgs e)
		{
			// Only a delegate value runs, and it is invoked with a null argument. Any other value
			// makes the click do nothing.
			if (settingItem.Value is SettingItemActionDelegate actionDelegate)
			{
				actionDelegate?.Invoke(null);
			}
		}
	}
}
