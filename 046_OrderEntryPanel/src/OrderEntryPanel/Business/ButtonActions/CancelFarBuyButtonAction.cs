/*
 * Defines the cancel_far_buy button (CXL FB, slim X FB).
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelFarBuyButtonAction : ButtonAction
{
	public CancelFarBuyButtonAction(Action<object> action) : base("cancel_far_buy", action)
	{
		this.ContextMenuName = "Cancel far buy (CXL FB)";
		this.SettingsText = "Show cancel far buy (CXL FB)";
		this.FullText = "CXL FB";
		this.SlimText = "X FB";
		this.Tooltip = "Cancel far buy order (CXL FB)";
	}

	/// <summary>
	/// Uses the same EnableCancelBuy check as the other buy-cancel buttons, on top of the base
	/// trading check.
	/// </summary>
	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelBuy;
	}
}
