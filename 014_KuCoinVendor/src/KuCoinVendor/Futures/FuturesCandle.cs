/*
 * A plain data holder for one candle bar: time, open, high, low, close, volume and amount, with no
 * check that the values are consistent with each other, such as High being at least Low.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace KuCoinVendor.Futures
{
    internal class FuturesCandle
    {
        public DateTime Time { get; set; }

        public double Open { get; set; }

        public double High { get; set; }

        public double Low { get; set; }

        public double Close { get; set; }

        public double Volume { get; set; }

        public double Amount { get; set; }
    }
}
