/*
 * Defines the cancelbuy button, shown as CXL B or X B in slim mode, which is enabled when trading
 * is allowed and the EnableCancelBuy flag is set.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelBuyButtonAction : ButtonAction
{
	public CancelBuyButtonAction(Action<object> action) : base("cancelbuy", action)
	{
		this.ContextMenuName = "Cancel buy (CXL B)";
		this.SettingsText = "Show cancel buy (CXL B)";
		this.FullText = "CXL B";
		this.SlimText = "X B";
		this.Tooltip = "Cancel buy orders (CXL B)";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelBuy;
	}
}
