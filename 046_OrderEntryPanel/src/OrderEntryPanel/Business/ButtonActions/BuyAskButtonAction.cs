/*
 * Defines the buy_ask button, labelled Ask or A in slim mode, which is enabled when trading is
 * allowed and the view model returns an order type with Limit behaviour.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;

public class BuyAskButtonAction : ButtonAction
{
	public BuyAskButtonAction(Action<object> action) : base("buy_ask", action)
	{
		this.ContextMenuName = "Ask";
		this.SettingsText = "Show Ask";
		this.FullText = "Ask";
		this.SlimText = "A";
		this.Tooltip = "Send buy Limit order on Ask price";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel) =>
		base.IsAllowed(viewModel) && viewModel.GetOrderType(OrderTypeBehavior.Limit) is not null;
}
