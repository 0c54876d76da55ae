/*
 * Builds a notification deal ticket from one order history record. The constructor derives the
 * ticket type, a header and a one-line description from the record's status, prices, quantities
 * and account. It then prepares the detail items that its custom action hands to the detail
 * plugin. Header, description and items are computed once, while the connection, symbol and
 * account interface members read the record live, with setters that discard values.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace NotificationCenterPlugin.Model.DealTickets
{
    internal sealed class DealTicketOrderHistory : DealTicket, IConnectionBindedObject, ICurrentSymbol, ICurrentAccount
    {
        private IList<DealTicketItem> items;
        public OrderHistory OrderHistory { get; }
        string IConnectionBindedObject.ConnectionId => OrderHistory.ConnectionId;
        Symbol ICurrentSymbol.CurrentSymbol { get => OrderHistory.Symbol; set { } }
        Account ICurrentAccount.CurrentAccount { get => OrderHistory.Account; set { } }

        public DealTicketOrderHistory(OrderHistory orderHistoryrty)
        {
            OrderHistory = orderHistoryrty;
            Type = orderHistoryrty.Status switch
            {
                OrderStatus.Created => DealTicketType.Open,
                OrderStatus.PartiallyFilled => DealTicketType.Closed,
                OrderStatus.Filled => DealTicketType.TakeProfit,
                OrderStatus.Cancelled => DealTicketType.StopLoss,
                _ => DealTicketType.Default,
            };

            // Null when the order has no order type, which leaves that part of the header empty.
            var ordertype = orderHistoryrty.OrderType?.Name;
            Header = orderHistoryrty.Status switch
            {
                OrderStatus.Created => $"{ordertype} order created",
                OrderStatus.PartiallyFilled => $"Partially filled {ordertype} order",
                OrderStatus.Filled => $"{ordertype} order filled",
                OrderStatus.Cancelled => $"{ordertype} order cancelled",
                OrderStatus.Rejected => $"{ordertype} order rejected",
                OrderStatus.Inactive => $"{ordertype} order inactive",
                _ => string.Empty
            };

            // Both fill states read "filled"; every status but Cancelled, including Rejected and
            // Inactive, reads "created".
            var status = orderHistoryrty.Status switch
            {
                OrderStatus.PartiallyFilled => "filled",
                OrderStatus.Filled => "filled",
                OrderStatus.Cancelled => "cancelled",
                _ => "created"
            };

            // The as cast gives null for a missing or non-string property, and then, as for an
            // empty name, the account name is used.
            string name = Core.Instance.CustomAccountPropertiesProvider.GetProperty(orderHistoryrty.Account, "CustomName") as string;
            if (string.IsNullOrEmpty(name))
            {
                name = orderHistoryrty.Account.Name;
            }

            string formattedPrice;
            // NaN or zero means no price; otherwise symbol formatting is tried first, then
            // max-precision formatting, then an empty string.
            if (!double.IsNaN(orderHistoryrty.Price) && orderHistoryrty.Price != 0)
                formattedPrice = orderHistoryrty.Symbol.FormatPrice(orderHistoryrty.Price) ??
                                 orderHistoryrty.Price.FormatPriceWithMaxPrecision() ?? "";
            else
                formattedPrice = string.Empty;

            string formattedTriggerPrice;
            if (!double.IsNaN(orderHistoryrty.TriggerPrice) && orderHistoryrty.TriggerPrice != 0)
                formattedTriggerPrice = orderHistoryrty.Symbol.FormatPrice(orderHistoryrty.TriggerPrice) ??
                                       orderHistoryrty.TriggerPrice.FormatPriceWithMaxPrecision() ?? "";
            else
                formattedTriggerPrice = string.Empty;

            // Upper-cases only the first character, so "rejected" becomes "Rejected".
            var formattedOriginalStatus = string.IsNullOrEmpty(orderHistoryrty.OriginalStatus) ? string.Empty :
                $"{orderHistoryrty.OriginalStatus[0].ToString().ToUpper()}{orderHistoryrty.OriginalStatus[1..]}";

            // Quantity is the filled amount, or the total when nothing is filled. The trigger
            // price fills the price slot when the price is blank, so price 0 with trigger 1.25
            // shows the formatted trigger.
            Description = $"{orderHistoryrty.Side} {orderHistoryrty.Symbol.FormatQuantity(orderHistoryrty.FilledQuantity == 0 ? orderHistoryrty.TotalQuantity : orderHistoryrty.FilledQuantity)} {orderHistoryrty.OrderTypeId} {orderHistoryrty.Symbol.Name} {(string.IsNullOrEmpty(formattedPrice) ? formattedTriggerPrice : formattedPrice)} {status}{(!string.IsNullOrEmpty(formattedOriginalStatus) ? $" [{formattedOriginalStatus}]" : string.Empty)} for {name}";


            var parameters = new ModifyOrderRequestParameters(OrderHistory);
            // For fills the request quantity is set to the executed size, so the detail items show
            // what was filled.
            if (orderHistoryrty.Status == OrderStatus.Filled || orderHistoryrty.Status == OrderStatus.PartiallyFilled)
            {
                parameters.Quantity = orderHistoryrty.FilledQuantity == 0 ? orderHistoryrty.TotalQuantity : orderHistoryrty.FilledQuantity;
            }

            // An order without a type yields an empty list, so the append below always has a list.
            items = OrderHistory.OrderType?.GetDealTicketItems(parameters) ?? new List<DealTicketItem>();

            if (!string.IsNullOrEmpty(formattedOriginalStatus))
            {
                items.Add(new DealTicketItem("Original Status", formattedOriginalStatus, 0));
            }
            // Opens the detail plugin with the header as PARAMETER and the items list as
            // PARAMETER2.
            CustomAction = () =>
            {
                Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
                {
                    Name = "DealTicketDetailInfoPlugin",
                    Parameters = new PluginParameters("PARAMETER", Header)
                        .Add("PARAMETER2", items)
                });
            };
        }
    }
}
