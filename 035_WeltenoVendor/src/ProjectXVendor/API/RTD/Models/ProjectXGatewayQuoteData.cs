/*
 * Holds a quote snapshot for a symbol from the market stream. It has symbol id and name, last
 * price, best bid and ask, change figures, session open, high, low, volume and two timestamps.
 * Every numeric value and both timestamps are nullable, so a message can fill only some of them
 * and the rest stay null.
 */
using System;
using System.Reflection;

namespace ProjectXVendor.API.RTD.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXGatewayQuoteData
    {
        public string Symbol
        {
            get;
            set;
        }

        public string SymbolName
        {
            get;
            set;
        }

        public decimal? LastPrice
        {
            get;
            set;
        }

        public decimal? BestBid
        {
            get;
            set;
        }

        public decimal? BestAsk
        {
            get;
            set;
        }

        public decimal? Change
        {
            get;
            set;
        }

        public decimal? ChangePercent
        {
            get;
            set;
        }

        public decimal? Open
        {
            get;
            set;
        }

        public decimal? High
        {
            get;
            set;
        }
        
        public decimal? Low
        {
            get;
            set;
        }

        public decimal? Volume
        {
            get;
            set;
        }

        /// <summary>
        /// LastUpdated and Timestamp are separate values, and either may be null independently of
        /// the other.
        /// </summary>
        public DateTimeOffset? LastUpdated
        {
            get;
            set;
        }

        public DateTimeOffset? Timestamp
        {
            get;
            set;
        }
    }
}
