/*
 * Defines the flatten_all button, shown as Flatten all or Flat.A in slim mode, which is enabled
 * when trading is allowed and the EnableFlattenAll flag is set.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class FlattenAllButtonAction : ButtonAction
{
	public FlattenAllButtonAction(Action<object> action) : base("flatten_all", action)
	{
		this.ContextMenuName = "Flatten all";
		this.SettingsText = "Show flatten all";
		this.FullText = "Flatten all";
		this.SlimText = "Flat.A";
		this.Tooltip = "Close all positions and cancel all orders";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableFlattenAll;
	}
}
