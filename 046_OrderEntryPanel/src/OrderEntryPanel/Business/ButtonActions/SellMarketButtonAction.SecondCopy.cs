/*
 * Defines the sell-market button in the same shape: two identifiers and the callback go to the
 * base, the constructor sets the display texts, and IsAllowed adds a Market-order check to the
 * base rules.
 */
using OrderEntryPanel.ViewModels;
using System;
using TradingPlatform.BusinessLayer;

namespace OrderEntryPanel.Business.ButtonActions
{
    /// <summary>
    /// Sends Sell Market order
    /// </summary>
    public class SellMarketButtonAction : RelatedButtonAction
    {
        public SellMarketButtonAction(Action<object> action)
            : base(
                "sell_mkt",
                "buy_mkt",
                action)
        {
            ContextMenuName = "Mkt";
            SettingsText = "Show Mkt";
            FullText = "Mkt";
            SlimText = "M";
            Tooltip = "Send sell Market order";
        }

        private protected override bool IsAllowed(EmbeddedOrderEntryViewModel viewModel)
        {
            // Because of short-circuiting, GetOrderType runs only after the base check succeeds,
            // and a null result makes the action not allowed.
            return base.IsAllowed(viewModel)
                && viewModel.GetOrderType(OrderTypeBehavior.Market) is not null;
        }
    }
}
