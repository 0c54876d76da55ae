/*
 * Defines the sell_mkt button. It extends RelatedButtonAction, so its show setting follows
 * buy_mkt, and it is enabled when trading is allowed and a Market-behaviour order type exists.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;

public class SellMarketButtonAction : RelatedButtonAction
{
	public SellMarketButtonAction(Action<object> action) : base("sell_mkt", "buy_mkt", action)
	{
		this.ContextMenuName = "Mkt";
		this.SettingsText = "Show Mkt";
		this.FullText = "Mkt";
		this.SlimText = "M";
		this.Tooltip = "Send sell Market order";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel) =>
		base.IsAllowed(viewModel) && viewModel.GetOrderType(OrderTypeBehavior.Market) is not null;
}
