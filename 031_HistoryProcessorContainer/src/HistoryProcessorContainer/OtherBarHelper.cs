/*
 * Holds the running totals of volume, price times volume and price squared times volume for the
 * trades at one timestamp.
 */
using System;

namespace HistoryProcessorContainer
{
    internal class OtherBarHelper
    {
        public double CumulativeVolume { get; set; }
        public double CumulativePriceVolume { get; set; }
        public double CumulativePriceVolumeSquared { get; set; }
        public DateTime Time { get; private set; }

        public OtherBarHelper(DateTime time)
        {
            this.Time = time;
        }
    }
}
