/*
 * Defines the sell_bid button. It extends RelatedButtonAction, so its show setting follows
 * buy_bid, and it is enabled when trading is allowed and a Limit-behaviour order type exists.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;

public class SellBidButtonAction : RelatedButtonAction
{
	public SellBidButtonAction(Action<object> action) : base("sell_bid", "buy_bid", action)
	{
		this.ContextMenuName = "Bid";
		this.SettingsText = "Show Bid";
		this.FullText = "Bid";
		this.SlimText = "B";
		this.Tooltip = "Send sell Limit order on Bid price";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel) =>
		base.IsAllowed(viewModel) && viewModel.GetOrderType(OrderTypeBehavior.Limit) is not null;
}
