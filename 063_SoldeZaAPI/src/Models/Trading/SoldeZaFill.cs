/*
 * Maps a JSON fill record whose numeric members are all nullable, so a key absent from the payload
 * stays null rather than reading as zero; side stays a raw string.
 */
using System.Runtime.Serialization;

namespace SoldeZa.API.Models.Trading
{
    [DataContract]
    public class SoldeZaFill
    {
        [DataMember(Name = "seqNumber")]
        public long? SequenceNumber { get; set; }

        [DataMember(Name = "timestamp")]
        public long?  Timestamp { get; set; }

        [DataMember(Name = "qty")]
        public double?  Quantity { get; set; }
        
        [DataMember(Name = "price")]
        public double?  Price { get; set; }

        [DataMember(Name = "side")]
        public string  Side { get; set; }
    }
}
