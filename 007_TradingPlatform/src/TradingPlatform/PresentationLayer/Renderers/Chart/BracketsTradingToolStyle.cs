/*
 * Holds two SlTpTradingToolStyle instances, one for stop loss and one for take profit, both built
 * from the same fonts provider, and exposes them as a single customizable settings tree. The
 * Settings getter nests each child's settings under its own group. The setter routes each group
 * back to its child. When neither group is present, the setter treats the list as a flat, prefixed
 * layout and hands that same list to both children. Theme changes are forwarded to both children.
 */
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	using System;
	using BusinessLayer;
	using Plugins;

	public sealed class BracketsTradingToolStyle : ICustomizable, IThemeChanged
	{
		private const string StopLossStyleSettingsGroupName = "StopLossStyle";
		private const string TakeProfitStyleSettingsGroupName = "TakeProfitStyle";
		private const string LegacySettingsPrefix = "SLTP.";

		private readonly SlTpTradingToolStyle stopLoss;

		private readonly SlTpTradingToolStyle takeProfit;

		/// <summary>
		/// True when either child style is visible, so the pair is hidden only when both are
		/// hidden.
		/// </summary>
		public bool HasVisible => this.StopLoss.Visible || TakeProfit.Visible;

		public SlTpTradingToolStyle StopLoss => stopLoss;

		public SlTpTradingToolStyle TakeProfit => takeProfit;

		private IChartTradingToolsFontsProvider fontsProvider;

		public IChartTradingToolsFontsProvider FontsProvider
		{
			get => this.fontsProvider;
			private set => this.fontsProvider = value;
		}

		public BracketsTradingToolStyle(IChartTradingToolsFontsProvider fontsProvider)
		{
			this.FontsProvider = fontsProvider;
			this.stopLoss = new SlTpTradingToolStyle(fontsProvider)
			{
				Name = loc.key(nameof(StopLoss))
			};
			this.takeProfit = new SlTpTradingToolStyle(fontsProvider)
			{
				Name = loc.key(nameof(TakeProfit))
			};
		}

		public IList<SettingItem> Settings
		{
			get
			{
				// A new list is built on every read; these group names must match the keys the
				// setter looks up.
				return new List<SettingItem>
				{
					new SettingItemGroup("StopLoss", this.StopLoss.Settings, 0),
					new SettingItemGroup("TakeProfit", this.TakeProfit.Settings, 0),
				};
			}
			set
			{
				var settings = new SettingsHolder(value);
				// Each group is applied only if present and its value is a nested item list; a
				// group holding another value type is ignored.
				if(settings.TryGetValue("StopLoss", out var item) && item.Value is IList<SettingItem> itemValue)
					this.StopLoss.Settings = itemValue;
				if(settings.TryGetValue("TakeProfit", out item) && item.Value is IList<SettingItem> itemValue1)
					this.TakeProfit.Settings = itemValue1;
				// Fallback for a flat list with neither group key: the "SLTP." prefix is stripped
				// in place from each item name, which mutates the caller's items, and the same
				// list goes to both children, e.g. "SLTP.X" becomes "X" for both.
				if(!settings.ContainsKey("StopLoss") && !settings.ContainsKey("TakeProfit"))
				{
					foreach(var oldItem in value)
					{
						oldItem.Name = oldItem.Name.Replace("SLTP.", string.Empty);
					}
					this.StopLoss.Settings = value;
					this.TakeProfit.Settings = value;
				}
			}
		}

		public void OnThemeChanged()
		{
			this.StopLoss.OnThemeChanged();
			this.TakeProfit.OnThemeChanged();
		}
	}
}
