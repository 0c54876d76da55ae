using System.Runtime.Serialization;

namespace SoldeZa.API.Models.MarketData
{
    /// <summary>
    /// Latest price of a pair: the last trade plus the best bid and ask.
    /// </summary>
    [DataContract]
    public class SoldeZaTick : SoldeZaTrade
    {
        [DataMember(Name = "bid")]
        public double Bid { get; set; }

        [DataMember(Name = "ask")]
        public double Ask { get; set; }
    }
}
