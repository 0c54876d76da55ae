/*
 * Data-contract model of one funding rate entry.
 */
using System;
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceFundingRate
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }

        [DataMember(Name = "fundingRate")]
        public double Value { get; set; }

        [DataMember(Name = "fundingTime")]
        public long FundingTime { get; set; }

        public override string ToString()
        {
            // P5 prints the rate as a percent with five decimals, so 0.0001 shows as 0.01000 %
            // (spacing varies by culture).
            return $"{Symbol} | {DateTimeOffset.FromUnixTimeMilliseconds(FundingTime)} | {Value:P5}";
        }
    }
}
