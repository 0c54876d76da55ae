/*
 * Defines the flatten button, shown as Flatten or Flat. in slim mode, which is enabled when
 * trading is allowed and the EnableFlatten flag is set.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;

public class FlattenButtonAction : ButtonAction
{
	public FlattenButtonAction(Action<object> action) : base("flatten", action)
	{
		this.ContextMenuName = "Flatten";
		this.SettingsText = "Show flatten";
		this.FullText = "Flatten";
		this.SlimText = "Flat.";
		this.Tooltip = "Close all positions and cancel all orders";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
	{
		return base.IsAllowed(viewModel) && viewModel.AllowedOperations.EnableFlatten;
	}
}
