/*
 * Base of the quote and trade tick types, adding only a timestamp to PolygonResponse.
 */
using System.Runtime.Serialization;

#nullable disable
namespace PolygonVendor.Data
{
    /// <summary>
    /// KnownType lets the serializer accept these subclasses where a LastTick is declared.
    /// </summary>
    [KnownType(typeof(CryptoQuote))]
    [KnownType(typeof(Quote))]
    [KnownType(typeof(Trade))]
    [KnownType(typeof(CryptoTrade))]
    [DataContract]
    internal class LastTick : PolygonResponse
    {
        [DataMember(Name = "timestamp")]
        public long TimeStamp { get; set; }
    }
}
