/*
 * Result holding option chain entries read from the quotedata key, built on SelmeRenResult.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.Lookup
{
    [DataContract]
    public class SelmeRenOptionChainResult : SelmeRenResult
    {
        [DataMember(Name = "quotedata")]
        public SelmeRenOptionChainItem[] Items { get; set; }
    }
}
