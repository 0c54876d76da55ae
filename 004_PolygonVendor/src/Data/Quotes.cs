/*
 * Declares the abstract base for stock tick messages and its quote subclass. The quote message
 * reads bid fields from lower-case keys and ask fields from the matching upper-case keys. The base
 * carries the timestamps, sequence number, conditions and tape that PolygonTradeMessage also
 * inherits.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.Data
{
    [DataContract]
    sealed class PolygonQuoteMessage : PolygonTickMessage
    {
        [DataMember(Name = "p")]
        public double BidPrice { get; set; }

        [DataMember(Name = "s")]
        public int BidSize { get; set; }

        [DataMember(Name = "x")]
        public int BidExchangeId { get; set; }

        /// <summary>
        /// Member names are case-sensitive, so "P", "S" and "X" are distinct from "p", "s" and "x"
        /// above.
        /// </summary>
        [DataMember(Name = "P")]
        public double AskPrice { get; set; }

        [DataMember(Name = "S")]
        public int AskSize { get; set; }

        [DataMember(Name = "X")]
        public int AskExchangeId { get; set; }

        [DataMember(Name = "i")]
        public int[] Indicators { get; set; }
    }

    /// <summary>
    /// Being abstract, it is only created as one of its subclasses, such as this quote message or
    /// PolygonTradeMessage.
    /// </summary>
    [DataContract]
    internal abstract class PolygonTickMessage
    {
        [DataMember(Name = "t")]
        public long SIPTime { get; set; }

        [DataMember(Name = "y")]
        public long ParticipantTimestamp { get; set; }

        [DataMember(Name = "f")]
        public long TradeReportingFacilityTimestamp { get; set; }

        [DataMember(Name = "q")]
        public int SequenceNumber { get; set; }

        /// <summary>
        /// An absent "c" key leaves Conditions at its default of null.
        /// </summary>
        [DataMember(Name = "c")]
        public int[] Conditions { get; set; }

        [DataMember(Name = "z")]
        public int Tape { get; set; }
    }
}
