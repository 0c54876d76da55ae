/*
 * Defines the cancelstop button, shown as X Stops or X STP in slim mode, which is enabled when
 * trading is allowed and EnableCancelStops is set.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelStopsButtonAction : ButtonAction
{
	public CancelStopsButtonAction(Action<object> action) : base("cancelstop", action)
	{
		this.ContextMenuName = "Cancel stops";
		this.SettingsText = "Show cancel stops";
		this.FullText = "X Stops";
		this.SlimText = "X STP";
		this.Tooltip = "Cancel Stop orders";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelStops;
	}
}
