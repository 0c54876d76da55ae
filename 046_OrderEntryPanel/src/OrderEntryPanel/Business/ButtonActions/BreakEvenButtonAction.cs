/*
 * Defines the break_even button, labelled BE in slim mode, which is enabled only while trading is
 * allowed and the view model reports open positions.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class BreakEvenButtonAction : ButtonAction
{
	public BreakEvenButtonAction(Action<object> action) : base("break_even", action)
	{
		this.ContextMenuName = "Break even";
		this.SettingsText = "Show break even";
		this.FullText = "Break even";
		this.SlimText = "BE";
		this.Tooltip = "Break even";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.HaveOpenPositions;
	}
}
