/*
 * Defines the cancellimit button, shown as X Limits or X LMT in slim mode, which is enabled when
 * trading is allowed and EnableCancelLimits is set.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelLimitsButtonAction : ButtonAction
{
	public CancelLimitsButtonAction(Action<object> action) : base("cancellimit", action)
	{
		this.ContextMenuName = "Cancel limits";
		this.SettingsText = "Show cancel limits";
		this.FullText = "X Limits";
		this.SlimText = "X LMT";
		this.Tooltip = "Cancel Limit orders";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelLimits;
	}
}
