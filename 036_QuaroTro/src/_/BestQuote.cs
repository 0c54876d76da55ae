/*
 * Plain holder for the best ask and bid prices and sizes together with a timestamp.
 */
using System;

namespace 냂
{
    internal class BestQuote
    {
        public double AskPrice { get; set; }
        public double AskSize { get; set; }
        public double BidPrice { get; set; }
        public double BidSize { get; set; }
        public DateTime Time { get; set; }
    }
}
