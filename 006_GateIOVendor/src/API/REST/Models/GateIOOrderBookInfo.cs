/*
 * Groups order book items under one base id; the constructor creates the list, so callers can add
 * entries without a null check.
 */
using System.Collections.Generic;

namespace GateIOVendor.API.REST.Models
{
    class GateIOOrderBookInfo
    {
        public long OrderBookBaseId { get; set; }
        public List<GateIOOrderBookItem> OrderBooks { get; set; }

        public GateIOOrderBookInfo()
        {
            OrderBooks = new List<GateIOOrderBookItem>();
        }
    }
}
