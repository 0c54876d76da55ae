/*
 * Defines the cancel_near_buy button (CXL NB, slim X NB), which is enabled by the EnableCancelBuy
 * flag after the base trading check, exactly like the far-buy button.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelNearBuyButtonAction : ButtonAction
{
	public CancelNearBuyButtonAction(Action<object> action) : base("cancel_near_buy", action)
	{
		this.ContextMenuName = "Cancel near buy (CXL NB)";
		this.SettingsText = "Show cancel near buy (CXL NB)";
		this.FullText = "CXL NB";
		this.SlimText = "X NB";
		this.Tooltip = "Cancel near buy order (CXL NB)";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelBuy;
	}
}
