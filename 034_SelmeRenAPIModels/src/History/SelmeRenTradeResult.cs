/*
 * Result with a trade count and, under the key trades, a single SelmeRenTradeItem rather than an
 * array.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.History
{
    [DataContract]
    public class SelmeRenTradeResult : SelmeRenResult
    {
        [DataMember(Name = "tradecount")]
        public int TradesCount { get; set; }

        [DataMember(Name = "trades")]
        public SelmeRenTradeItem Item { get; set; }
    }
}
