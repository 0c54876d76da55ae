/*
 * Base for result types, carrying any service error reported with them.
 */
using System.Runtime.Serialization;

namespace SelmeRen.API.Models
{
    [DataContract]
    public class SelmeRenResult
    {
        [DataMember(Name = "error")]
        public SelmeRenError Error { get; set; }
    }
}
