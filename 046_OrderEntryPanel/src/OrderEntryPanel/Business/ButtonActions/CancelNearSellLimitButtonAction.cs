/*
 * Defines the internal cancel_near_sell_limit button (CXL NSL, slim X NSL).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

internal class CancelNearSellLimitButtonAction : ButtonAction
{
	public CancelNearSellLimitButtonAction(Action<object> action) : base("cancel_near_sell_limit", action)
	{
		this.ContextMenuName = "Cancel near sell limit (CXL NSL)";
		this.SettingsText = "Show cancel near sell limit (CXL NSL)";
		this.FullText = "CXL NSL";
		this.SlimText = "X NSL";
		this.Tooltip = "Cancel near sell limit order (CXL NSL)";
	}

	/// <summary>
	/// Requires trading plus both EnableCancelSell and EnableCancelLimits; either flag being false
	/// disables the button.
	/// </summary>
	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelSell && viewModel.AllowedOperations.EnableCancelLimits;
	}
}
