/*
 * Defines the internal cancel_far_sell_stop button (CXL FSS, slim X FSS).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

internal class CancelFarSellStopButtonAction : ButtonAction
{
	public CancelFarSellStopButtonAction(Action<object> action) : base("cancel_far_sell_stop", action)
	{
		this.ContextMenuName = "Cancel far sell stop (CXL FSS)";
		this.SettingsText = "Show cancel far sell stop (CXL FSS)";
		this.FullText = "CXL FSS";
		this.SlimText = "X FSS";
		this.Tooltip = "Cancel far sell stop order (CXL FSS)";
	}

	/// <summary>
	/// Requires trading plus both EnableCancelSell and EnableCancelStops; either flag being false
	/// disables the button.
	/// </summary>
	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelSell && viewModel.AllowedOperations.EnableCancelStops;
	}
}
