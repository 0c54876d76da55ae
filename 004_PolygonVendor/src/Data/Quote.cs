/*
 * Holds a quote's ask and bid prices, sizes and exchanges, each under a spelled-out lower-case
 * key, on top of LastTick's timestamp.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    internal class Quote : LastTick
    {
        [DataMember(Name = "askprice")]
        public double AskPrice { get; set; }
        /// <summary>
        /// Sizes are double here, while PolygonQuoteMessage reads its sizes as int.
        /// </summary>
        [DataMember(Name = "asksize")]
        public double Asksize { get; set; }
        [DataMember(Name = "bidprice")]
        public double BidPrice { get; set; }
        [DataMember(Name = "bidsize")]
        public double BidSize { get; set; }
        [DataMember(Name = "askexchange")]
        public int AskExchange { get; set; }
        [DataMember(Name = "bidexchange")]
        public int BidExchange { get; set; }
    }
}
