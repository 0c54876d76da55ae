/*
 * Provides helpers that convert protocol messages into platform values, including order type ids,
 * order statuses and sides. It also compares order requests and brackets with their current state
 * and formats orders for logs. OrderResponseWaiter accepts only order and bracket responses that
 * carry its client sequence id, and IdBuilder joins numeric ids with an underscore.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Strings = a.k;

namespace 낗
{
    /// <summary>
    /// Static class with different methods.
    /// </summary>
    internal static class ProtocolExtensions
    {
        internal static string ToOrderTypeId(this ProtoProtocol.OrderTypeEnum orderType)
        {
            // Market, Limit, Stop and StopLimit each map to one id; any other value throws an
            // ArgumentException that names the value.
            switch (orderType)
            {
                case ProtoProtocol.OrderTypeEnum.Market:
                    return Strings.낙();
                case ProtoProtocol.OrderTypeEnum.Limit:
                    return Strings.낗();
                case ProtoProtocol.OrderTypeEnum.Stop:
                    return Strings.냕();
                case ProtoProtocol.OrderTypeEnum.StopLimit:
                    return Strings.냀();
                default:
                    throw new ArgumentException(Strings.냞() + orderType);
            }
        }

        internal static OrderStatus ToOrderStatus(this ProtoProtocol.OrderInfoMsg.OrderStateEnum orderState)
        {
            // Error and ErrorModify both map to Refused; any other state throws.
            switch (orderState)
            {
                case ProtoProtocol.OrderInfoMsg.OrderStateEnum.Submitted:
                    return OrderStatus.Opened;
                case ProtoProtocol.OrderInfoMsg.OrderStateEnum.Canceled:
                    return OrderStatus.Cancelled;
                case ProtoProtocol.OrderInfoMsg.OrderStateEnum.Error:
                case ProtoProtocol.OrderInfoMsg.OrderStateEnum.ErrorModify:
                    return OrderStatus.Refused;
                default:
                    throw new ArgumentException(Strings.냼() + orderState);
            }
        }

        /// <summary>
        /// Unlike the overload above, a Submitted order's status here depends on its quantities,
        /// and ErrorModify falls to the default branch and throws.
        /// </summary>
        internal static OrderStatus ToOrderStatus(this ProtoProtocol.OrderInfoMsg orderInfo)
        {
            var OrderState = orderInfo.OrderState;
            switch (OrderState)
            {
                case ProtoProtocol.OrderInfoMsg.OrderStateEnum.Submitted:
                    {
                        // Submitted with nothing filled and nothing pending is treated as
                        // cancelled: filled 0 and pending 0 give Cancelled, filled 0 and pending 4
                        // give Opened, filled 3 and pending 2 give PartiallyFilled, filled 5 and
                        // pending 0 give Filled.
                        if (orderInfo.FilledQty == 0 && orderInfo.PendingQty == 0)
                            return OrderStatus.Cancelled;

                        if (orderInfo.FilledQty == 0)
                            return OrderStatus.Opened;

                        return orderInfo.PendingQty != 0 ? OrderStatus.PartiallyFilled : OrderStatus.Filled;
                    }
                case ProtoProtocol.OrderInfoMsg.OrderStateEnum.Canceled:
                    return OrderStatus.Cancelled;
                case ProtoProtocol.OrderInfoMsg.OrderStateEnum.Error:
                    return OrderStatus.Refused;
                default:
                    throw new ArgumentException(Strings.넄() + orderInfo.OrderState + Strings.냮() + orderInfo.FilledQty);
            }
        }

        internal static Side GetSide(this ProtoProtocol.OrderInfoMsg orderInfo)
        {
            // Buy when either quantity is positive, Sell otherwise; filled 0 and pending 0 give
            // Sell.
            if (0 < orderInfo.FilledQty || 0 < orderInfo.PendingQty)
                return Side.Buy;
            else
                return Side.Sell;
        }

        internal static Side GetSide(this ProtoProtocol.FillTradeReportMsg fillReport)
        {
            return ToSide(fillReport.Quantity);
        }

        internal static Side ToSide(this int quantity)
        {
            // The sign carries the side: -2 gives Sell, while 0 and 2 both give Buy.
            if (quantity < 0)
                return Side.Sell;
            else
                return Side.Buy;
        }

        internal static bool IsSamePrice(this SlTpHolder holder, ProtoProtocol.BracketInfoMsg bracketInfo)
        {
            // A holder in any measurement other than Absolute holds an offset, so its Price is
            // compared with the bracket's Ticks; an Absolute holder is compared with the bracket's
            // Price.
            return holder.PriceMeasurement != PriceMeasurement.Absolute ? holder.Price == bracketInfo.Ticks : holder.Price == bracketInfo.Price;
        }

        internal static bool HasChanges(this OrderRequestParameters request, MessageOpenOrder openOrder)
        {
            // A price or trigger that is NaN or default counts as unchanged, so only the quantity
            // decides: request price NaN, trigger NaN and quantity 5 against a total of 3 give
            // true. A differing price or trigger returns true at once.
            if ((request.Price.IsNanOrDefault() || openOrder.Price == request.Price) && (request.TriggerPrice.IsNanOrDefault() || openOrder.TriggerPrice == request.TriggerPrice))
            {
                return !request.Quantity.IsNanOrDefault() && openOrder.TotalQuantity != request.Quantity;
            }
            return true;
        }

        internal static string ToLogString(this ProtoProtocol.OrderInfoMsg orderInfo)
        {
            // The last value written is the total quantity, the sum of pending and filled.
            return $"{Strings.냴()}{orderInfo.SeqClientId}{Strings.냖()}{orderInfo.OrgServerId}{Strings.냄()}{orderInfo.OrderType}{Strings.냄()}{orderInfo.OrderState}{Strings.냋()}{orderInfo.FilledQty}{Strings.낟()}{orderInfo.PendingQty + orderInfo.FilledQty}";
        }

        internal static string ToLogString(this ProtoProtocol.OrderInsertMsg orderInsert)
        {
            return $"{Strings.냴()}{orderInsert.SeqClientId}{Strings.냄()}{orderInsert.OrderType}{Strings.냋()}{orderInsert.Quantity}";
        }
    }

    /// <summary>
    /// Waits for an order-and-bracket response and uses Accepts to filter out the ones that belong
    /// to other requests.
    /// </summary>
    internal class OrderResponseWaiter : ResponseWaiter<MelviRio.OrdersAndBracketsResponse>, IResponseFilter
    {
        public int? SeqClientId { get; set; }

        public OrderResponseWaiter(long timeout) : base(timeout)
        {
        }

        /// <summary>
        /// With no SeqClientId set, every response is accepted. Otherwise a response must contain
        /// at least one bracket or order with that id, and a null list counts as no match.
        /// </summary>
        public bool Accepts(MelviRio.OrdersAndBracketsResponse response)
        {
            return !this.SeqClientId.HasValue
                || response.BracketsInfos?.Any(IsMatch) == true
                || response.OrderInfos?.Any(IsMatch) == true;
        }

        private bool IsMatch(ProtoProtocol.BracketInfoMsg bracketInfo)
        {
            // Value is safe here because Accepts calls the matchers only after HasValue was found
            // true.
            return bracketInfo.SeqClientId == this.SeqClientId.Value;
        }
        private bool IsMatch(ProtoProtocol.OrderInfoMsg orderInfo)
        {
            return orderInfo.SeqClientId == this.SeqClientId.Value;
        }
    }

    internal class IdBuilder
    {
        /// <summary>
        /// Every builder below joins with this separator, so ids 12 and 3 become "12_3", and 12, 3
        /// and 60 become "12_3_60".
        /// </summary>
        internal const string SEPARATOR = "_";

        internal static string Create(long symbolID, long datasetID)
        {
            return Join(SEPARATOR, new long[] { symbolID, datasetID });
        }

        /// <summary>
        /// Gives the same text as the two-argument Create and CreateId, so all three can be matched
        /// against one another.
        /// </summary>
        internal static string CreateKey(long symbolID, long datasetID)
        {
            return Join(SEPARATOR, new long[] { symbolID, datasetID });
        }

        internal static string Create(long symbolID, long datasetID, long scale)
        {
            return Join(SEPARATOR, symbolID, datasetID, scale);
        }

        internal static string CreateId(long symbolID, long datasetID)
        {
            return Join(SEPARATOR, symbolID, datasetID);
        }

        private static string Join(string separator = SEPARATOR, params long[] items)
        {
            return string.Join(separator, items);
        }
    }
}
