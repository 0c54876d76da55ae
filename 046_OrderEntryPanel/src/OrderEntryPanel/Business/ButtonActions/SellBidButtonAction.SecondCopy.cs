/*
 * Defines the sell-at-bid button: the constructor hands two identifiers and the click callback to
 * the base and sets the display texts, and IsAllowed adds a Limit-order check on top of the base
 * rules.
 */
using OrderEntryPanel.ViewModels;
using System;
using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel.Business.ButtonActions
{
    /// <summary>
    /// Sends Sell Limit order to Bid price
    /// </summary>
    public class SellBidButtonAction : RelatedButtonAction
    {
        public SellBidButtonAction(Action<object> action)
            : base(
                "sell_bid",
                "buy_bid",
                action)
        {
            ContextMenuName = "Bid";
            SettingsText = "Show Bid";
            FullText = "Bid";
            SlimText = "B";
            Tooltip = "Send sell Limit order on Bid price";
        }

        private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
        {
            // A null from GetOrderType makes the action not allowed even when the base check
            // passes.
            return base.IsAllowed(viewModel)
                && viewModel.GetOrderType(OrderTypeBehavior.Limit) is not null;
        }
    }
}
