using System.Runtime.Serialization;

namespace SoldeZa.API.Models.MarketData
{
    /// <summary>
    /// A currency the exchange lists.
    /// </summary>
    [DataContract]
    public class SoldeZaAsset
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }

        [DataMember(Name = "name")]
        public string Name { get; set; }

        /// <summary>Decimal digits of its amounts.</summary>
        [DataMember(Name = "digits")]
        public int Digits { get; set; }

        /// <summary>Whether it can be traded.</summary>
        [DataMember(Name = "canMarket")]
        public bool CanMarket { get; set; }
    }
}
