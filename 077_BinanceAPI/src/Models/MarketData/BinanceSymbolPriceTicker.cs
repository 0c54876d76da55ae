/*
 * Data-contract model pairing a symbol with its latest price as a decimal; ToString prints "symbol
 * | price".
 */
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceSymbolPriceTicker
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }

        [DataMember(Name = "price")]
        public decimal Price { get; set; }

        public override string ToString()
        {
            return $"{Symbol} | {Price}";
        }
    }
}
