/*
 * Defines the buy_bid button, labelled Bid or B in slim mode, which is enabled when trading is
 * allowed and the view model returns an order type with Limit behaviour.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;

public class BuyBidButtonAction : ButtonAction
{
	public BuyBidButtonAction(Action<object> action) : base("buy_bid", action)
	{
		this.ContextMenuName = "Bid";
		this.SettingsText = "Show Bid";
		this.FullText = "Bid";
		this.SlimText = "B";
		this.Tooltip = "Send buy Limit order on Bid price";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel) =>
		base.IsAllowed(viewModel) && viewModel.GetOrderType(OrderTypeBehavior.Limit) is not null;
}
