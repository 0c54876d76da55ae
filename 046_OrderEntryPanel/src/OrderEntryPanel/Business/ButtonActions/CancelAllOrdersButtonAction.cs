/*
 * Defines the cancelorders button, shown as X Orders or X Ord. in slim mode, which is enabled only
 * while trading is allowed and the view model reports open orders.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelAllOrdersButtonAction : ButtonAction
{
	public CancelAllOrdersButtonAction(Action<object> action) : base("cancelorders", action)
	{
		this.ContextMenuName = "Cancel orders";
		this.SettingsText = "Show cancel orders";
		this.FullText = "X Orders";
		this.SlimText = "X Ord.";
		this.Tooltip = "Cancel all orders";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.HaveOpenOrders;
	}
}
