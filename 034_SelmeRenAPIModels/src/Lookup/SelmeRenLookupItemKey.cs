/*
 * Data contract that identifies a symbol on an exchange, with the exchange's short and long names
 * read from the camel-case keys exShName and exLgName.
 */
using System.Runtime.Serialization;
using SelmeRen.API.Extensions;

namespace SelmeRen.API.Models.Lookup
{
    [DataContract]
    public class SelmeRenLookupItemKey
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }
        [DataMember(Name = "exchange")]
        public string Exchange { get; set; }
        [DataMember(Name = "exShName")]
        public string ExchangeShortName { get; set; }
        [DataMember(Name = "exLgName")]
        public string ExchangeLongName { get; set; }

    }
}
