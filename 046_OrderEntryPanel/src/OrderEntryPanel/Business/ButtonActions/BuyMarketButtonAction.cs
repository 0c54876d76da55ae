/*
 * Defines the buy_mkt button, labelled Mkt or M in slim mode, which is enabled when trading is
 * allowed and the view model returns an order type with Market behaviour.
 */
namespace OrderEntryPanel.Business.ButtonActions;

using System;
using OrderEntryPanel.ViewModels;
using TradingPlatform.BusinessLayer;

public class BuyMarketButtonAction : ButtonAction
{
	public BuyMarketButtonAction(Action<object> action) : base("buy_mkt", action)
	{
		this.ContextMenuName = "Mkt";
		this.SettingsText = "Show Mkt";
		this.FullText = "Mkt";
		this.SlimText = "M";
		this.Tooltip = "Send buy Market order";
	}

	private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel) =>
		base.IsAllowed(viewModel) && viewModel.GetOrderType(OrderTypeBehavior.Market) is not null;
}
