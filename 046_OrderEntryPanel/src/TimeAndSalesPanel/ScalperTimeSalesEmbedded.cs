/*
 * A Time & Sales panel meant to sit inside another panel. It hides the toolbar, removes the
 * rollover and "Settings" menu entries, and adds a "Setup Actions" entry that calls
 * ShowAlertSettings with "Filter". Populate lets the host pass an IFormattedValueProvider under
 * "FormattedValueProvider". Drag-and-drop from the table is turned off by an empty override.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
// using TradingPlatform.PresentationLayer.Renderers.MenuFlyout; -- mdcontrol: absent namespace, nothing of it used here
using TradingPlatform.PresentationLayer.Renderers.Table;
// using Color = TradingPlatform.PresentationLayer.Plugins.NativeColor; -- mdcontrol: absent types, the aliases are unused
// using Rectangle = TradingPlatform.PresentationLayer.Plugins.NativeRectangle;
using OpenTelemetry.Trace;
using static TimeAndSalesPanel.TimeAndSales;

namespace TimeAndSalesPanel
{
	public class ScalperTimeSalesEmbedded : TimeAndSales
	{
		NativeMenuItem setupActionsItem;
		protected override TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRenderer TopToolBar => null;
		public static TradingPlatform.PresentationLayer.Plugins.PluginInfo GetInfo()
		{
			var nativeWindowParameters = NativeWindowParameters.Panel;
			nativeWindowParameters.BrowserUsageType = BrowserUsageType.Minimal;
			return new TradingPlatform.PresentationLayer.Plugins.PluginInfo
			{
				Name = "ScalperTimeAndSalesEmbeddedPanel",
				Title = "Embedded Time & Sales",
				WindowParameters = nativeWindowParameters,
				AllowSettings = true,
				SupportedEvents = new[] { "ExternalVisibleChanged"}
			};
		}

		
		public override void Initialize()
		{
			base.Initialize();
			// The toolbar is hidden through both the panel flag and the renderer itself.
			this.ShowToolBar =false;

			this.toolBarRenderer.Visible = false;
			((TradingPlatform.PresentationLayer.Renderers.Renderer)this.table).ContextMenuItems.Remove(rolloverMI);
			// Created once here and inserted again each time a context menu is shown.
			this.setupActionsItem = new NativeMenuItem()
			{
				Text = loc._("Setup Actions"),
				Action = this.OnAlertsMenuClick
			};
		}

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			// Missing args, or a parameter that is not an IFormattedValueProvider, keep the
			// provider already set.
			var provider = args?.GetParam("FormattedValueProvider") as IFormattedValueProvider;
			if (provider != null)
			{
				this.FormattedValueProvider = provider;
			}
		}

		protected override void Table_OnDoDragDrop(object[] obj)
		{
		}

		protected override void ShowContextMenu(TradingPlatform.PresentationLayer.Plugins.NativeContextMenu contextMenu)
		{
			// All three inserts use the same index, so each pushes the previous one down. The
			// order before the last original item ends up separator, Setup Actions, separator.
			// "Settings" is then removed by exact text match.
			int end = contextMenu.Items.Count - 1;
			contextMenu.Items.Insert(end, new NativeMenuSeparator());
			contextMenu.Items.Insert(end, setupActionsItem);
			contextMenu.Items.Insert(end, new NativeMenuSeparator());
			contextMenu.Items.RemoveAll(i => i.Text == "Settings");
			base.ShowContextMenu(contextMenu);
		}

		private void OnAlertsMenuClick(TradingPlatform.PresentationLayer.Plugins.NativeMenuItem item)
		{
			this.ShowAlertSettings("Filter");
		}
	}
}
