/*
 * Defines the cancel_far_sell button (CXL FS, slim X FS), which is enabled by the same
 * EnableCancelSell flag the other sell-cancel buttons check, after the base trading check.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class CancelFarSellButtonAction : ButtonAction
{
	public CancelFarSellButtonAction(Action<object> action) : base("cancel_far_sell", action)
	{
		this.ContextMenuName = "Cancel far sell (CXL FS)";
		this.SettingsText = "Show cancel far sell (CXL FS)";
		this.FullText = "CXL FS";
		this.SlimText = "X FS";
		this.Tooltip = "Cancel far sell order (CXL FS)";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableCancelSell;
	}
}
