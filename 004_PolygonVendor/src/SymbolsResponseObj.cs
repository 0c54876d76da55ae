/*
 * Company detail record, with each property bound to its JSON key. Most fields, including
 * listdate, updated and active, are kept as raw strings with no parsing. Tags and similar arrive
 * as string arrays, and only market cap and employee count are numeric.
 */
using System.Runtime.Serialization;

namespace PolygonVendor
{
    [DataContract]
    internal class SymbolsResponseObj
    {
        [DataMember(Name = "logo")]
        public string Logo { get; set; }

        /// <summary>
        /// Kept as raw text, so callers must parse the list date themselves before comparing or
        /// sorting by it.
        /// </summary>
        [DataMember(Name = "listdate")]
        public string Listdate { get; set; }

        [DataMember(Name = "cik")]
        public string Cik { get; set; }

        [DataMember(Name = "bloomberg")]
        public string Bloomberg { get; set; }

        [DataMember(Name = "figi")]
        public string Figi { get; set; }

        [DataMember(Name = "lei")]
        public string Lei { get; set; }

        [DataMember(Name = "sic")]
        public string Sic { get; set; }

        [DataMember(Name = "country")]
        public string Country { get; set; }

        [DataMember(Name = "industry")]
        public string Industry { get; set; }

        [DataMember(Name = "sector")]
        public string Sector { get; set; }

        /// <summary>
        /// Nullable, so a missing or null key leaves null rather than zero, and callers can tell an
        /// absent value from a real zero.
        /// </summary>
        [DataMember(Name = "marketcap")]
        public long? Marketcap { get; set; }

        [DataMember(Name = "employees")]
        public int? Employees { get; set; }

        [DataMember(Name = "phone")]
        public string Phone { get; set; }

        [DataMember(Name = "ceo")]
        public string Ceo { get; set; }

        [DataMember(Name = "url")]
        public string Url { get; set; }

        [DataMember(Name = "description")]
        public string Description { get; set; }

        [DataMember(Name = "exchange")]
        public string Exchange { get; set; }

        [DataMember(Name = "name")]
        public string Name { get; set; }

        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }

        [DataMember(Name = "exchangeSymbol")]
        public string ExchangeSymbol { get; set; }

        [DataMember(Name = "hq_address")]
        public string Hq_address { get; set; }

        [DataMember(Name = "hq_state")]
        public string Hq_state { get; set; }

        [DataMember(Name = "hq_country")]
        public string Hq_country { get; set; }

        [DataMember(Name = "type")]
        public string Type { get; set; }

        [DataMember(Name = "updated")]
        public string Updated { get; set; }

        [DataMember(Name = "tags")]
        public string[] Tags { get; set; }

        [DataMember(Name = "similar")]
        public string[] Similar { get; set; }

        /// <summary>
        /// Held as a string, not a bool, so the text is taken exactly as received.
        /// </summary>
        [DataMember(Name = "active")]
        public string Active { get; set; }
    }
}
