/*
 * Defines the reverseandcancel button, which is enabled when trading is allowed and there is at
 * least one open position or open order; having neither disables it.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class ReverseAndCancelButtonAction : ButtonAction
{
	public ReverseAndCancelButtonAction(Action<object> action) : base("reverseandcancel", action)
	{
		this.ContextMenuName = "Reverse and cancel";
		this.SettingsText = "Show reverse and cancel";
		this.FullText = "Reverse and cancel";
		this.SlimText = "Rev. can.";
		this.Tooltip = "Reverse and cancel";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel)
			&& (viewModel.AllowedOperations.HaveOpenPositions || viewModel.AllowedOperations.HaveOpenOrders);
	}
}
