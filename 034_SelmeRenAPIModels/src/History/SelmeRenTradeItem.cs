/*
 * Data contract that pairs one symbol's identity, given as equity info, lookup key and symbol
 * string, with its array of historical trades under the key trade.
 */
using SelmeRen.API.Extensions;
using SelmeRen.API.Models.Lookup;
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.History
{
    [DataContract]
    public class SelmeRenTradeItem
    {
        [DataMember(Name = "equityinfo")]
        public SelmeRenEquityInfo EquityInfo { get; set; }
        [DataMember(Name = "trade")]
        public SelmeRenHistoricalTrade[] Trades { get; set; }
        [DataMember(Name = "key")]
        public SelmeRenLookupItemKey Key { get; set; }
        [DataMember(Name = "symbolstring")]
        public string SymbolString { get; set; }
    }
}
