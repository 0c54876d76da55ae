/*
 * Data contract for one lookup match, combining the symbol string, the symbol and exchange key,
 * and the instrument names and type.
 */
using System.Runtime.Serialization;
using SelmeRen.API.Extensions;

namespace SelmeRen.API.Models.Lookup
{
    [DataContract]
    public class SelmeRenLookupItem
    {
        [DataMember(Name ="symbolstring")]
        public string SymbolString { get; set; }
        [DataMember(Name ="key")]
        public SelmeRenLookupItemKey Key { get; set; }
        [DataMember(Name = "equityinfo")]
        public SelmeRenEquityInfo EquityInfo { get; set; }

    }
}
