/*
 * Data contract for one smart lookup match, read from camel-case keys: market cap, symbol and
 * numeric symbol id, alias strings, country code, name, exchange details and symbol type.
 */
using SelmeRen.API.Extensions;
using System.Runtime.Serialization;

namespace SelmeRen.API.Models.Lookup
{
    [DataContract]
    public class SelmeRenSmartLookupItem
    {
        [DataMember(Name = "marketCap")]
        public double MarketCap { get; set; }
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }
        [DataMember(Name = "symbolId")]
        public long SymbolId { get; set; }

        /// <summary>
        /// Aliases is an array that stays null, not empty, when nothing sets it.
        /// </summary>
        [DataMember(Name = "aliases")]
        public string[] Aliases { get; set; }

        [DataMember(Name = "countryCode")]
        public string CountryCode { get; set; }
        [DataMember(Name = "name")]
        public string Name { get; set; }
        [DataMember(Name = "exchange")]
        public string Exchange { get; set; }
        [DataMember(Name = "exchangeShortName")]
        public string ExchangeShortName { get; set; }
        [DataMember(Name = "exchangeCode")]
        public string ExchangeCode { get; set; }
        [DataMember(Name = "symbolType")]
        public string SymbolType { get; set; }
    }
}
