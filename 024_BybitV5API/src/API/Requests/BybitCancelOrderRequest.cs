/*
 * Identifies one order to cancel by symbol and order id. OrderFilter is optional and stays null
 * unless set.
 */
using BybitV5API.API.Models;

namespace BybitV5API.API.Requests
{
    public class BybitCancelOrderRequest
    {
        public BybitSymbol Symbol { get; }
        public string OrderId { get; }
        public BybitOrderFilter? OrderFilter { get; set; }

        public  BybitCancelOrderRequest(BybitSymbol symbol, string orderId)
        {
            Symbol = symbol;
            OrderId = orderId;
        }
    }
}
