/*
 * Base for toolbar buttons bound to one setting item of the active drawing tool. Sort order and
 * visibility come straight from that item. Update swaps in the item with the same name from a
 * newer settings list, and UpdateSettingValue writes a changed value back to the tool through a
 * chart command.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ChartTools
{
	using System;
	using System.Collections.Generic;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Renderers.Chart;
	using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;

	internal abstract class SettingToolButton : ToolButton
	{
		protected SettingItem settingItem;
		public SettingItem SettingItem
		{
			get { return settingItem; }
			protected set
			{
				if (settingItem.Equals(value))
				{
					return;
				}
				settingItem = value;
			}
		}

		public override int SortIndex => SettingItem.SortIndex;

		public override bool IsVisible => SettingItem.IsVisualizationAllowed && SettingItem.Visible;

		private protected void UpdateSettingValue(string name, object value)
		{
			// Returns without effect when no tool view or cached tool is attached.
			DataCacheTool tool = this.ToolView?.dataCacheTool;
			if (tool == null)
			{
				return;
			}
			IList<SettingItem> settings = tool.ContextSettings;
			settings.UpdateItemValue(name, value);
			// The whole updated settings list is applied by executing a command through the
			// chart's command processor.
			this.Renderer.Chart.CommandProcessor.ExecuteCommand(new SetDrawingContextSettingsChartCommand(tool.GetRelatedCollection(this.Renderer.Chart), tool, settings));
		}

		public override void Update(IList<SettingItem> settings)
		{
			var setting = settings.GetItemByName(SettingItem.Name);
			if (setting is not null)
			{
				SettingItem = setting;
			}
		}
	}
}
