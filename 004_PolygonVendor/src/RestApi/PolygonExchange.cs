/*
 * Describes an exchange: the abstract base maps id, type, market and name, and two sealed
 * subclasses add market-specific fields. The crypto form adds only a url, while the stock form
 * adds mic, tape, code and url.
 */
using System.Runtime.Serialization;

namespace PolygonVendor.RestApi
{
    /// <summary>
    /// Being abstract, it is only created as one of the two sealed subclasses below.
    /// </summary>
    [DataContract]
    public abstract class PolygonExchange
    {
        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "type")]
        public string Type { get; set; }

        [DataMember(Name = "market")]
        public string Market { get;set; }

        [DataMember(Name = "name")]
        public string Name { get; set; }
    }


    [DataContract]
    public sealed class PolygonCryptoExchange : PolygonExchange
    {
        [DataMember(Name = "url")]
        public string Url { get; set; }
    }

    [DataContract]
    public sealed class PolygonStockExchange : PolygonExchange
    {
        [DataMember(Name = "mic")]
        public string Mic { get; set; }

        /// <summary>
        /// Tape is a string here, while PolygonTickMessage reads its "z" tape value as an int.
        /// </summary>
        [DataMember(Name = "tape")]
        public string Tape { get; set; }

        [DataMember(Name = "code")]
        public string Code { get; set; }

        [DataMember(Name = "url")]
        public string Url { get; set; }
    }

}
