/*
 * Holds a nullable price and amount for a symbol, read through JsonOrderBooksConverter;
 * GateIOOrderBooks declares no members.
 */
using GateIOVendor.API.REST.JsonConverters;

namespace GateIOVendor.API.REST.Models
{
    [Newtonsoft.Json.JsonConverter(typeof(JsonOrderBooksConverter))]
    class GateIOOrderBookPriceQuantity
    {
        public string SymbolName { get; set; }
        public double? Price { get; set; }
        public double? Amount { get; set; }
    }

    class GateIOOrderBooks
    {
    }
}
