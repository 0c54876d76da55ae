/*
 * Defines the internal cancel_near_buy_limit button (CXL NBL, slim X NBL).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

internal class CancelNearBuyLimitButtonAction : ButtonAction
{
	public CancelNearBuyLimitButtonAction(Action<object> action) : base("cancel_near_buy_limit", action)
	{
		this.ContextMenuName = "Cancel near buy limit (CXL NBL)";
		this.SettingsText = "Show cancel near buy limit (CXL NBL)";
		this.FullText = "CXL NBL";
		this.SlimText = "X NBL";
		this.Tooltip = "Cancel near buy limit order (CXL NBL)";
	}

	/// <summary>
	/// Requires trading plus both EnableCancelBuy and EnableCancelLimits; either flag being false
	/// disables the button.
	/// </summary>
	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelBuy && viewModel.AllowedOperations.EnableCancelLimits;
	}
}
