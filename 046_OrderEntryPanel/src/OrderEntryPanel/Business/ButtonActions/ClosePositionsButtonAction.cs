/*
 * Defines the closepositions button, shown as X Positions or X Pos. in slim mode, which is enabled
 * only while trading is allowed and open positions exist.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class ClosePositionsButtonAction : ButtonAction
{
	public ClosePositionsButtonAction(Action<object> action) : base("closepositions", action)
	{
		this.ContextMenuName = "Close positions";
		this.SettingsText = "Show close positions";
		this.FullText = "X Positions";
		this.SlimText = "X Pos.";
		this.Tooltip = "Close all positions";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.HaveOpenPositions;
	}
}
