/*
 * Top-level exchange info model holding the server time in Unix milliseconds plus arrays of rate
 * limits and symbols.
 */
using System;
using System.Runtime.Serialization;

namespace BinanceAPI.Models.MarketData
{
    [DataContract]
    public class BinanceExchangeInfo
    {
        [DataMember(Name = "timezone")]
        public string TimeZone { get; set; }

        [DataMember(Name = "serverTime")]
        public long ServerTime { get; set; }

        [DataMember(Name = "rateLimits")]
        public BinanceRateLimits[] RateLimits { get; set; }

        [DataMember(Name = "symbols")]
        public BinanceSymbol[] Symbols { get; set; }

        public override string ToString()
        {
            // Prints server time as UTC clock time; a null Symbols array prints an empty count.
            return
                $"{TimeZone} | {DateTimeOffset.FromUnixTimeMilliseconds(ServerTime).DateTime} | {Symbols?.Length} symbols";
        }
    }
}
