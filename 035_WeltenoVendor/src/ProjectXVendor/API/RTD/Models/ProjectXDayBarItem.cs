/*
 * Holds one day's summary for a symbol: bid, ask, change, change percent, open, high, low and
 * volume, each a nullable decimal, plus a time.
 */
using System;
using System.Reflection;

namespace ProjectXVendor.API.RTD.Models
{
    [Obfuscation(Exclude = true)]
    class ProjectXDayBarItem
    {
        public decimal? Bid
        {
            get;
            set;
        }

        public decimal? Ask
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
        /// Time is not nullable, so an item that was never filled shows DateTime.MinValue while its
        /// prices stay null.
        /// </summary>
        public DateTime Time
        {
            get;
            set;
        }
    }
}
