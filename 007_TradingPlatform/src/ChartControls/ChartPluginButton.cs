/*
 * Button that opens a settings popup plugin beneath itself on a left release and reports the value
 * chosen there through ValueSelected. IsPluginActive holds the button in the Pressed state and
 * blocks hover updates from the release until the popup window's visibility changes.
 * OnPluginOpened and OnPluginWindowVisibleChanged track that change with a one-time subscription.
 */
using System;
using System.Drawing;
using ChartWidgets;
using Localization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using Chart = TradingPlatform.PresentationLayer.Renderers.Chart.Chart;

namespace ChartControls
{
	internal class ChartPluginButton : ChartButton
	{
		internal Chart Chart
		{
			get
			{
				return this.chart;
			}
			set
			{
				this.chart = value;
			}
		}

		private bool IsPluginActive
		{
			get
			{
				return this.isPluginActive;
			}
			set
			{
				this.isPluginActive = value;
				if (this.isPluginActive)
				{
					this.State = WidgetState.Pressed;
					return;
				}
				this.State = WidgetState.Normal;
			}
		}

		internal event Action<object> ValueSelected;

		internal override void OnMouseUp(ChartMouseNativeEventArgs e)
		{
			// A release outside clears the popup flag, which returns the button to Normal.
			if (!this.ClientRectangle.Contains(((NativeMouseEventArgs)e).Location))
			{
				this.IsPluginActive = false;
				return;
			}
			if (!this.IsLeftButton(e))
			{
				return;
			}
			Point point = this.ClientRectangle.Location;
			Chart chart = this.Chart;
			// Without a Chart, the point is passed on unconverted.
			if (chart != null)
			{
				point = chart.PointToScreen(point.X, point.Y);
			}
			point.Y += 25;
			// Centers the 70-pixel-wide popup under the button: a width of 60 at X 100 gives 100 +
			// 30 - 35 = 95.
			point.X += (int)((double)this.ClientRectangle.Width / 2.0 - 35.0);
			this.IsPluginActive = true;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = Strings.SettingsPopupPluginName(),
				Parameters = new PluginParameters().Add(Strings.SizeKey(), new Size(70, 30)).Add(Strings.LocationKey(), point).Add(Strings.DataKey(), this.SettingItemProvider?.Invoke()).Add(Strings.CallbackKey(), new Action<object>(this.OnValueSelected)),
				CommandCallback = new Action<IPlugin>(this.OnPluginOpened)
			});
		}

		private void OnPluginWindowVisibleChanged(INativeWindow window)
		{
			this.IsPluginActive = false;
			// Unsubscribes after the first visibility change, so each opening is tracked only
			// once.
			this.plugin.Window.VisibleChangedNative -= this.OnPluginWindowVisibleChanged;
		}

		internal override void OnMouseMove(ChartMouseNativeEventArgs e)
		{
			// Keeps the Pressed look while the popup is open.
			if (this.IsPluginActive)
			{
				return;
			}
			base.OnMouseMove(e);
		}

		private void OnValueSelected(object value)
		{
			Action<object> action = this.ValueSelected;
			if (action == null)
			{
				return;
			}
			action(value);
		}

		private void OnPluginOpened(IPlugin openedPlugin)
		{
			this.plugin = openedPlugin;
			this.plugin.Window.VisibleChangedNative += this.OnPluginWindowVisibleChanged;
		}

		internal Func<SettingItem> SettingItemProvider;

		private Chart chart;

		private bool isPluginActive;

		private IPlugin plugin;
	}
}
