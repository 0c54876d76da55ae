using System;

namespace JaldeNor
{
    /// <summary>
    /// Bar data item
    /// </summary>
    public class BarChartWebServicesBar
    {
        /// <summary>
        /// Bar time
        /// </summary>
        public DateTime Time { get; set; }
        /// <summary>
        /// Bar open price
        /// </summary>
        public double Open { get; set; }
        /// <summary>
        /// Bar high price
        /// </summary>
        public double High { get; set; }
        /// <summary>
        /// Bar low price
        /// </summary>
        public double Low { get; set; }
        /// <summary>
        /// Bar close price
        /// </summary>
        public double Close { get; set; }
        /// <summary>
        /// Bar volume
        /// </summary>
        public double Volume { get; set; }
    }
}
