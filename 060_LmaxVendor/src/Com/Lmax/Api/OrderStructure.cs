/*
 * Keeps every update of one order in the order they were passed in, starting with the first.
 * OriginalOrder is therefore the first version and LatestOrder the newest.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer.Utils;

namespace Com.Lmax.Api
{
    public class OrderStructure
    {
        //id исходного ордера
        public string OrderID;
        //хранит все обновления ордера
        private readonly List<Order.Order> _orders;
        public Order.Order OriginalOrder => _orders.FirstOrDefault();
        public Order.Order LatestOrder => _orders.LastOrDefault();
        public void ProcessOrder(Order.Order order) => _orders.Add(order);

        public OrderStructure(Order.Order order)
        {
            _orders = new List<Order.Order>() { order};
            // OrderID comes from the first order; ProcessOrder does not change it.
            OrderID = order.OrderId;
        }

    }
}
