/*
 * Defines the cancelsell button, shown as CXL S or X S in slim mode, which is enabled when trading
 * is allowed and the EnableCancelSell flag is set.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelSellButtonAction : ButtonAction
{
	public CancelSellButtonAction(Action<object> action) : base("cancelsell", action)
	{
		this.ContextMenuName = "Cancel sell (CXL S)";
		this.SettingsText = "Show cancel sell (CXL S)";
		this.FullText = "CXL S";
		this.SlimText = "X S";
		this.Tooltip = "Cancel sell orders (CXL S)";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelSell;
	}
}
