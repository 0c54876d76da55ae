/*
 * Futures order request whose JSON form comes from GateIOFuturesPlaceOrderRequestConverter, since
 * its properties carry no JSON attributes of their own. The one-argument constructor sets only the
 * contract. The four-argument one also sets size, price and time in force. Close, Text, StpAct and
 * IsReduceOnly are set by neither constructor and keep their defaults until assigned.
 */
using GateIOVendor.API.REST.JsonConverters;
using Newtonsoft.Json;

namespace GateIOVendor.API.REST.Models
{
    [JsonConverter(typeof(GateIOFuturesPlaceOrderRequestConverter))]
    class GateIOFuturesPlaceOrderRequest
    {
        public string Contract { get; set; }
        public int Size { get; set; }
        public int Iceberg { get; set; }

        public double Price { get; set; }
        public GateIOVendor.API.REST.Models.GateIOOrderTimeInForce TIF { get; set; }
        public bool Close { get; set; }
        public string Text { get; set; }
        public string StpAct { get; set; }
        public bool IsReduceOnly { get; set; }

        public GateIOFuturesPlaceOrderRequest(string s)
        {
            Contract = s;
        }

        public GateIOFuturesPlaceOrderRequest(string s, int ai, double aj, GateIOVendor.API.REST.Models.GateIOOrderTimeInForce ak)
        {
            Contract = s;
            Size = ai;
            Price = aj;
            TIF = ak;
            Iceberg = 0;
        }
    }
}
