/*
 * Defines the cancel_near_sell button (CXL NS, slim X NS), which is enabled by the
 * EnableCancelSell flag after the base trading check, exactly like the far-sell button.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelNearSellButtonAction : ButtonAction
{
	public CancelNearSellButtonAction(Action<object> action) : base("cancel_near_sell", action)
	{
		this.ContextMenuName = "Cancel near sell (CXL NS)";
		this.SettingsText = "Show cancel near sell (CXL NS)";
		this.FullText = "CXL NS";
		this.SlimText = "X NS";
		this.Tooltip = "Cancel near sell order (CXL NS)";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelSell;
	}
}
