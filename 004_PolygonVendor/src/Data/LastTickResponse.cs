/*
 * Base of the "last" response wrappers, adding the symbol they refer to.
 */
using System.Runtime.Serialization;

#nullable disable
namespace PolygonVendor.Data
{
    /// <summary>
    /// Registers the four wrappers as known types, so a declared LastTickResponse can hold any of
    /// them.
    /// </summary>
    [KnownType(typeof(CryptoQuoteLast))]
    [KnownType(typeof(QuoteLast))]
    [KnownType(typeof(TradeLast))]
    [KnownType(typeof(CryptoTradeLast))]
    [DataContract]
    internal class LastTickResponse : PolygonResponse
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }
    }
}
