/*
 * Defines the internal cancel_far_sell_limit button (CXL FSL, slim X FSL).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

internal class CancelFarSellLimitButtonAction : ButtonAction
{
	public CancelFarSellLimitButtonAction(Action<object> action) : base("cancel_far_sell_limit", action)
	{
		this.ContextMenuName = "Cancel far sell limit (CXL FSL)";
		this.SettingsText = "Show cancel far sell limit (CXL FSL)";
		this.FullText = "CXL FSL";
		this.SlimText = "X FSL";
		this.Tooltip = "Cancel far sell limit order (CXL FSL)";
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
