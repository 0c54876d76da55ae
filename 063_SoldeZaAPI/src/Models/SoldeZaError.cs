/*
 * Holds one text value read from or written to the JSON key "message".
 */
using System.Runtime.Serialization;

namespace SoldeZa.API.Models
{
    [DataContract]
    public class SoldeZaError
    {
        [DataMember(Name = "message")]
        public string Message { get; set; }
    }
}
