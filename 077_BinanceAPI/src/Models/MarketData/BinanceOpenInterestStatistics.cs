/*
 * Data-contract model of one open interest sample, with its time in Unix milliseconds.
 */
using System;
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceOpenInterestStatistics
    {
        [DataMember(Name = "symbol")]
        public string Symbol { get; set; }

        [DataMember(Name = "sumOpenInterest")]
        public double SumOpenInterest { get; set; }

        [DataMember(Name = "sumOpenInterestValue")]
        public double SumOpenInterestValue { get; set; }

        [DataMember(Name = "timestamp")]
        public long Timestamp { get; set; }

        public override string ToString()
        {
            // Date keeps only the calendar day of the UTC time, so samples taken within one day
            // print the same date.
            return $"{DateTimeOffset.FromUnixTimeMilliseconds(Timestamp).Date} | {SumOpenInterest} | {SumOpenInterestValue}";
        }
    }
}
