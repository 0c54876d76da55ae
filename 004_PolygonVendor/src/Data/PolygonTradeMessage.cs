/*
 * Maps one stock trade message's single-letter keys onto named properties, on top of the timing,
 * sequence, condition and tape fields of PolygonTickMessage.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{ 
    [DataContract]
    sealed class PolygonTradeMessage : PolygonTickMessage
    {
        [DataMember(Name = "i")]
        public string TradeId { get; set; }

        /// <summary>
        /// Data member names are case-sensitive, so "I" is a separate key from "i" above.
        /// </summary>
        [DataMember(Name = "I")]
        public string OriginalTradeId { get; set; }

        [DataMember(Name = "x")]
        public int Exchange { get; set; }

        [DataMember(Name = "p")]
        public double Price { get; set; }

        [DataMember(Name = "s")]
        public int Size { get; set; }

        [DataMember(Name = "r")]
        public int TradeReportingFacilityId { get; set; }

        [DataMember(Name = "e")]
        public int Correction { get; set; }
    }
}
