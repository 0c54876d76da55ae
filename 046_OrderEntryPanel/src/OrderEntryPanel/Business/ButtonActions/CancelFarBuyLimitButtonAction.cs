/*
 * Defines the internal cancel_far_buy_limit button (CXL FBL, slim X FBL).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

internal class CancelFarBuyLimitButtonAction : ButtonAction
{
	public CancelFarBuyLimitButtonAction(Action<object> action) : base("cancel_far_buy_limit", action)
	{
		this.ContextMenuName = "Cancel far buy limit (CXL FBL)";
		this.SettingsText = "Show cancel far buy limit (CXL FBL)";
		this.FullText = "CXL FBL";
		this.SlimText = "X FBL";
		this.Tooltip = "Cancel far buy limit order (CXL FBL)";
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
