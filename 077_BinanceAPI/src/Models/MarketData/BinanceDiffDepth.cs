/*
 * Model of an incremental depth message, keyed by one-letter JSON names, carrying an update id
 * range and the changed price levels.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceDiffDepth
    {
        [DataMember(Name = "s")]
        public string Symbol { get; set; }

        [DataMember(Name = "U")]
        public long FirstUpdateId { get; set; }

        [DataMember(Name = "u")]
        public long FinalUpdateId { get; set; }

        [DataMember(Name = "pu")]
        public long PrevUpdateId { get; set; }

        [DataMember(Name = "b")]
        public decimal[][] BidsArray
        {
            // Write-only: the serializer hands in [price, quantity] rows, stored as a price-keyed
            // map, so [[100.5, 2]] makes Bids[100.5] = 2; a repeated price makes ToDictionary
            // throw, and so does a null array.
            set => Bids = value.ToDictionary(i => i[0], i => i[1]);
        }

        public IDictionary<decimal, decimal> Bids { get; private set; }

        [DataMember(Name = "a")]
        public decimal[][] AsksArray
        {
            // Same conversion as BidsArray, filling Asks.
            set => Asks = value.ToDictionary(i => i[0], i => i[1]);
        }

        public IDictionary<decimal, decimal> Asks { get; private set; }

        public override string ToString()
        {
            return
                $"U = {FirstUpdateId} | u = {FinalUpdateId} | pu = {PrevUpdateId} | {Symbol} | {Bids?.Count} Bids | {Asks?.Count} Asks";
        }
    }
}
