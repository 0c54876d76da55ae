/*
 * Defines the internal cancel_far_buy_stop button (CXL FBS, slim X FBS).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

internal class CancelFarBuyStopButtonAction : ButtonAction
{
	public CancelFarBuyStopButtonAction(Action<object> action) : base("cancel_far_buy_stop", action)
	{
		this.ContextMenuName = "Cancel far buy stop (CXL FBS)";
		this.SettingsText = "Show cancel far buy stop (CXL FBS)";
		this.FullText = "CXL FBS";
		this.SlimText = "X FBS";
		this.Tooltip = "Cancel far buy stop order (CXL FBS)";
	}

	/// <summary>
	/// Requires trading plus both EnableCancelBuy and EnableCancelStops; either flag being false
	/// disables the button.
	/// </summary>
	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelBuy && viewModel.AllowedOperations.EnableCancelStops;
	}
}
