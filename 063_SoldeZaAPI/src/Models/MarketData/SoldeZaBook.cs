using System.Runtime.Serialization;
using System.Collections.Generic;

namespace SoldeZa.API.Models.MarketData
{
    /// <summary>
    /// Order book of a pair: a full snapshot (book) or a sequenced diff (bookUpdate).
    /// Levels are keyed by the price text; a diff's amounts are added to the stored ones.
    /// </summary>
    [DataContract]
    public class SoldeZaBook
    {
        [DataMember(Name = "pair")]
        public string Pair { get; set; }

        [DataMember(Name = "seqNumber")]
        public long SeqNumber { get; set; }

        /// <summary>CRC32 (as signed int) of the ask then bid levels after the update.</summary>
        [DataMember(Name = "checksum")]
        public int CheckSum { get; set; }

        [DataMember(Name = "bid")]
        public Dictionary<string, double> Bid { get; set; }

        [DataMember(Name = "ask")]
        public Dictionary<string, double> Ask { get; set; }
    }
}
