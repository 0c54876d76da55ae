/*
 * Data-contract model of a symbol's leverage, read from the one-letter keys "s" and "l".
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading
{
    [DataContract]
    public class BinanceSymbolLeverage
    {
        [DataMember(Name = "s")]
        public string Symbol { get; set; }

        [DataMember(Name = "l")]
        public int Leverage { get; set; }
    }
}
