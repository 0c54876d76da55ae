/*
 * A trade record and the response type that wraps an array of trades with the pair name and last
 * id. The converter fills the fields through internal setters, and DateTime turns the fractional
 * Unix timestamp into a UTC DateTime.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace KrakenAPI
{
    /// <summary>
    /// Setters are internal, so only code in this assembly, such as the trade converter, can fill a
    /// trade.
    /// </summary>
    internal sealed class KrakenTrade : KrakenDataObject
    {
        private decimal priceField;
        private decimal volumeField;
        /// <summary>
        /// Unix seconds as a decimal, with the fraction holding sub-second precision.
        /// </summary>
        private decimal timestampField;
        private KrakenOrderSide sideField;
        private KrakenOrderType orderTypeField;
        private string miscellaneousField;
        
        public decimal Price
        {
            get => priceField;
            internal set => priceField = value;
        }
        
        public decimal Volume
        {
            get => volumeField;
            internal set => volumeField = value;
        }
        
        public decimal Timestamp
        {
            get => timestampField;
            internal set => timestampField = value;
        }
        
        public KrakenOrderSide Side
        {
            get => sideField;
            internal set => sideField = value;
        }
        
        public KrakenOrderType OrderType
        {
            get => orderTypeField;
            internal set => orderTypeField = value;
        }
        
        public string Miscellaneous
        {
            get => miscellaneousField;
            internal set => miscellaneousField = value;
        }
        
        public DateTime DateTime
        {
            get
            {
                // The fraction of a second is scaled by 10,000,000 to get 100 ns ticks. For
                // example, 1600000000.25 gives 0.25 and then 2,500,000 ticks, which is a quarter
                // second.
                var nanoseconds = (long)(Timestamp % 1 * 10000000);
                // The cast drops the fraction, so the whole seconds and the ticks added next are
                // not counted twice.
                var dateTime = DateTimeOffset.FromUnixTimeSeconds((int)Timestamp).UtcDateTime;
                return dateTime.AddTicks(nanoseconds);
            }
        }
        
        public override string ToString() => $"{Timestamp}|{Price}|{Volume}";
    }
    
    /// <summary>
    /// Deserializing this type always goes through the trade converter instead of default property
    /// mapping.
    /// </summary>
    [JsonConverter(typeof(KrakenTradeResponseConverter))]
    internal sealed class KrakenTradeResponse : PairResult<KrakenTrade[]>
    {
        
    }
}
