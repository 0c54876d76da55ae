/*
 * Exposes a strategy's settings to the settings screen as an ICustomizable object holding a list
 * built from GetCopy of each setting of the given strategy.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules.PlaceOrderStrategies;

namespace OrderEntryPanel.ViewControllers;

public sealed class PlaceOrderSettingsStrategyWrapper : ICustomizable
{
	public IList<SettingItem> Settings
	{
		get => this.selectedStrategySettings ?? new List<SettingItem>();
		// Incoming items are passed to UpdateValues on the held list.
		set => this.selectedStrategySettings?.UpdateValues(value);
	}
	
	private readonly List<SettingItem> selectedStrategySettings;
	
	public PlaceOrderSettingsStrategyWrapper(OrderPlacingStrategyInfo orderPlacingStrategyInfo)
	{
		this.selectedStrategySettings = orderPlacingStrategyInfo.Settings.Select(s => s.GetCopy()).ToList();
	}
}
