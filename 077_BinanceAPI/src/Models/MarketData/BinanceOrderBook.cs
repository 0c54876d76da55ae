/*
 * Order book snapshot model: the serializer passes bid and ask rows through write-only array
 * setters that turn them into price-to-quantity maps.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceOrderBook
    {
        [DataMember(Name = "lastUpdateId")]
        public long LastUpdateId { get; set; }

        [DataMember(Name = "bids")]
        public decimal[][] BidsArray
        {
            // Each row's first element becomes the price key and its second the quantity; a
            // repeated price throws from ToDictionary.
            set => Bids = value.ToDictionary(i => i[0], i => i[1]);
        }

        public IDictionary<decimal, decimal> Bids { get; private set; }

        [DataMember(Name = "asks")]
        public decimal[][] AsksArray
        {
            set => Asks = value.ToDictionary(i => i[0], i => i[1]);
        }

        public IDictionary<decimal, decimal> Asks { get; private set; }

        public override string ToString()
        {
            return $"{LastUpdateId} | {Bids?.Count} Bids | {Asks?.Count} Asks";
        }
    }
}
