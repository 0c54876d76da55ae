using System.Runtime.Serialization;

namespace SoldeZa.API.Models.MarketData
{
    /// <summary>
    /// Sentiment figures of a pair inside its 24-hour info.
    /// </summary>
    [DataContract]
    public class SoldeZaSentimentData
    {
        /// <summary>Open interest.</summary>
        [DataMember(Name = "interest")]
        public double Interest { get; set; }
    }
}
