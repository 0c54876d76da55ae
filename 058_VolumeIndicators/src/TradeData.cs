/*
 * Mutable record of one drawn circle: aggressor side, accumulated size, price, time and the cached
 * diameter that the indicator rewrites in place.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace VolumeIndicators
{
    public class TradeData
    {
        public AggressorFlag flag { get; set; }
        /// <summary>
        /// Grows when later trades are merged into this one.
        /// </summary>
        public double size { get; set; }
        public double price { get; set; }
        public float circleDiameter { get; set; }
        public DateTime time { get; set; }

        public TradeData(AggressorFlag flag, double size, double price, float circleDiameter, DateTime time)
        {
            this.flag = flag;
            this.size = size;
            this.price = price;
            this.circleDiameter = circleDiameter;
            this.time = time;

        }
    }
}
