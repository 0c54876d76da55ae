/*
 * Maps one order book entry from the JSON fields "size" and "price"; the price stays an unparsed
 * string.
 */
namespace GateIOVendor.API.REST.Models
{
    class GateIOOrderBook
    {
        [Newtonsoft.Json.JsonProperty("size")]
        public int Size { get; set; }
        [Newtonsoft.Json.JsonProperty("price")]
        public string Price { get; set; }
    }
}
