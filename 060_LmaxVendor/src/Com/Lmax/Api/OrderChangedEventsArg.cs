/*
 * Pairs an order with a status; the one-argument constructor marks it as Replace.
 */
using System.Text.Json;

namespace Com.Lmax.Api
{
    public class OrderChangedEventsArg
    {
        public Order.Order Order;
        public OrderStatus Status;
        public OrderChangedEventsArg(Order.Order order)
        {
            Order = order;
            Status = OrderStatus.Replace;
        }
        public OrderChangedEventsArg(Order.Order order, OrderStatus status)
        {
            Order = order;
            Status = status;
        }
    }
}
