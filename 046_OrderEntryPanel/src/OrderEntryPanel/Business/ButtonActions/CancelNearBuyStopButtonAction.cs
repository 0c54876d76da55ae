/*
 * Defines the internal cancel_near_buy_stop button (CXL NBS, slim X NBS).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

internal class CancelNearBuyStopButtonAction : ButtonAction
{
	public CancelNearBuyStopButtonAction(Action<object> action) : base("cancel_near_buy_stop", action)
	{
		this.ContextMenuName = "Cancel near buy stop (CXL NBS)";
		this.SettingsText = "Show cancel near buy stop (CXL NBS)";
		this.FullText = "CXL NBS";
		this.SlimText = "X NBS";
		this.Tooltip = "Cancel near buy stop order (CXL NBS)";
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
