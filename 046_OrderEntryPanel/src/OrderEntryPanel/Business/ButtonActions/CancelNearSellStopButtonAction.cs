/*
 * Defines the internal cancel_near_sell_stop button (CXL NSS, slim X NSS).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

internal class CancelNearSellStopButtonAction : ButtonAction
{
	public CancelNearSellStopButtonAction(Action<object> action) : base("cancel_near_sell_stop", action)
	{
		this.ContextMenuName = "Cancel near sell stop (CXL NSS)";
		this.SettingsText = "Show cancel near sell stop (CXL NSS)";
		this.FullText = "CXL NSS";
		this.SlimText = "X NSS";
		this.Tooltip = "Cancel near sell stop order (CXL NSS)";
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
