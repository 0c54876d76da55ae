/*
 * Button that, on a left release inside it, raises Clicked and then opens the context-menu plugin
 * with the items that MenuItemsProvider returns. Unlike the base button, it does not toggle
 * IsActive.
 */
using System;
using System.Collections.Generic;
using ChartWidgets;
using Localization;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;

namespace ChartControls
{
	internal class ChartMenuButton : ChartButton
	{
		internal override event Action<ChartButton> Clicked;

		public override string Text
		{
			get
			{
				return base.Text;
			}
			set
			{
				// Any real text change resets State to Normal, so a button still Pressed after a
				// click returns to its normal look.
				if (!string.IsNullOrEmpty(base.Text) && base.Text.Equals(value))
				{
					return;
				}
				base.Text = value;
				this.State = WidgetState.Normal;
			}
		}

		internal override void OnMouseUp(ChartMouseNativeEventArgs e)
		{
			if (this.ClientRectangle.Contains(((NativeMouseEventArgs)e).Location))
			{
				if (!this.IsLeftButton(e))
				{
					return;
				}
				this.Clicked?.Invoke(this);
				// A null provider or a null list opens no menu; an empty list still sends the
				// command.
				List<NativeMenuItem> items = this.MenuItemsProvider?.Invoke();
				if (items != null)
				{
					Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
					{
						Name = Strings.ContextMenuPluginName(),
						Parameters = new PluginParameters(Strings.DataKey(), new NativeContextMenu(Array.Empty<NativeMenuItem>())
						{
							Items = items
						})
					});
				}
			}
			else
			{
				this.State = WidgetState.Normal;
			}
		}

		public Func<List<NativeMenuItem>> MenuItemsProvider;
	}
}
