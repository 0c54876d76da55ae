/*
 * Holds a price band with Top and Bottom bounds, a Price, and a From to To time span.
 */
using System;

namespace PriceActionPlugin.Patterns.PricePivotPattern
{
    internal class Zone
    {
        public double Top { get; set; }
        public double Bottom { get; set; }
        public double Price { get; set; }
        public DateTime From { get; set; }
        public DateTime To { get; set; }
    }
}
