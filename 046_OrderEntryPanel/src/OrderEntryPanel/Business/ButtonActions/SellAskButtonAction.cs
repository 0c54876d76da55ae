/*
 * Defines the sell_ask button. It extends RelatedButtonAction, so its show setting follows
 * buy_ask, and it is enabled when trading is allowed and a Limit-behaviour order type exists.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;

public class SellAskButtonAction : RelatedButtonAction
{
	public SellAskButtonAction(Action<object> action) : base("sell_ask", "buy_ask", action)
	{
		this.ContextMenuName = "Ask";
		this.SettingsText = "Show Ask";
		this.FullText = "Ask";
		this.SlimText = "A";
		this.Tooltip = "Send sell Limit order on Ask price";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel) =>
		base.IsAllowed(viewModel) && viewModel.GetOrderType(OrderTypeBehavior.Limit) is not null;
}
