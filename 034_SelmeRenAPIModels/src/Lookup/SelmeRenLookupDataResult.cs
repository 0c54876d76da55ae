/*
 * Result that lists matched instruments under lookupdata, together with the symbol count from
 * symbolcount, built on SelmeRenResult.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.Lookup
{
    [DataContract]
    public class SelmeRenLookupDataResult : SelmeRenResult
    {
        [DataMember(Name = "lookupdata")]
        public SelmeRenLookupItem[] LookupData { get; set; }
        [DataMember(Name = "symbolcount")]
        public int SymbolsCount { get; set; }
    }
}
