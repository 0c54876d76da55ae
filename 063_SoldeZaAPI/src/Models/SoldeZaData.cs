/*
 * Envelope that every stream message and every market-data reply is deserialized into. Each JSON
 * key maps to one member, and members whose key is absent from a message stay null, so readers
 * test for null to see what a given message carries.
 */
using System.Runtime.Serialization;
using SoldeZa.API.Models.Accounting;
using SoldeZa.API.Models.MarketData;
using SoldeZa.API.Models.Trading;

namespace SoldeZa.API.Models
{
    [DataContract]
    public class SoldeZaData
    {
        [DataMember(Name = "latestPrices")]
        public SoldeZaTick[] LatestPrices { get; set; }
        
        /// <summary>
        /// The JSON key starts with a digit and cannot be a C# identifier, so the property is named
        /// DailyInfo.
        /// </summary>
        [DataMember(Name = "24hInfo")]
        public SoldeZa24HInfo[] DailyInfo { get; set;  }
        
        [DataMember(Name = "candleHistory")]
        public SoldeZaCandle[] CandleHistory { get; set;  }
        
        [DataMember(Name = "tickHistory")]
        public SoldeZaTrade[] TickHistory { get; set;  }
        
        [DataMember(Name = "tick")]
        public SoldeZaTick Tick { get; set; }
        
        [DataMember(Name = "book")]
        public SoldeZaBook Book { get; set; }

        [DataMember(Name = "bookUpdate")]
        public SoldeZaBook BookUpdate { get; set; }
        
        [DataMember(Name = "orderStatus")]
        public SoldeZaOrder OrderStatus { get; set; }
        
        [DataMember(Name = "walletUpdate")]
        public SoldeZaWalletUpdate WalletUpdate { get; set; }
    }
}
