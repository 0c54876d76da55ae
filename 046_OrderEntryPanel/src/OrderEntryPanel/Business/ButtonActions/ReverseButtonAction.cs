/*
 * Defines the reverse button, shown as Rev. in slim mode, which is enabled only while trading is
 * allowed and open positions exist.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class ReverseButtonAction : ButtonAction
{
	public ReverseButtonAction(Action<object> action) : base("reverse", action)
	{
		this.ContextMenuName = "Reverse";
		this.SettingsText = "Show reverse";
		this.FullText = "Reverse";
		this.SlimText = "Rev.";
		this.Tooltip = "Reverse position";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.HaveOpenPositions;
	}
}
