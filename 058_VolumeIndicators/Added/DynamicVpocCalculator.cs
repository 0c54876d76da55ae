using System;
using System.Collections.Generic;
using System.Linq;

namespace VolumeIndicators
{
    /// <summary>
    /// The running volume profile of the Dynamic VPOC indicator: volume per price level of the ticks pushed since the
    /// last Clear. POC is the level with the most volume (on a tie, the one that reached it first). The value area
    /// starts at the POC and grows one level at a time towards the side (above or below) whose next level holds more
    /// volume (above on a tie) until it holds the given percentage of the whole volume; TopArea and BottomArea are its
    /// highest and lowest levels. All three are 0 until a tick is pushed.
    /// </summary>
    public class DynamicVpocCalculator
    {
        private readonly object locker = new object();
        private readonly SortedDictionary<double, double> volumeByPrice = new SortedDictionary<double, double>();
        private readonly double volumeAreaPercent;
        private double totalVolume;
        private double pocVolume;

        public double POC { get; private set; }
        public double TopArea { get; private set; }
        public double BottomArea { get; private set; }

        public DynamicVpocCalculator(int volumeAreaWidthPercent)
        {
            this.volumeAreaPercent = volumeAreaWidthPercent;
        }

        /// <summary>
        /// Adds a tick to the profile and moves the POC where needed. A history tick (isHistory) leaves the value area
        /// for RecalculateVolumeArea, which the history path calls at each bar's close; a live tick recalculates it at once.
        /// </summary>
        public void Push(DynamicVpocSource source, bool isHistory)
        {
            if (source == null || double.IsNaN(source.Price) || double.IsNaN(source.Volume))
                return;

            lock (this.locker)
            {
                this.volumeByPrice.TryGetValue(source.Price, out double volume);
                volume += source.Volume;
                this.volumeByPrice[source.Price] = volume;
                this.totalVolume += source.Volume;

                if (volume > this.pocVolume)
                {
                    this.pocVolume = volume;
                    this.POC = source.Price;
                }

                if (!isHistory)
                    this.RecalculateVolumeAreaCore();
            }
        }

        public void RecalculateVolumeArea()
        {
            lock (this.locker)
                this.RecalculateVolumeAreaCore();
        }

        public void Clear()
        {
            lock (this.locker)
            {
                this.volumeByPrice.Clear();
                this.totalVolume = 0;
                this.pocVolume = 0;
                this.POC = 0;
                this.TopArea = 0;
                this.BottomArea = 0;
            }
        }

        private void RecalculateVolumeAreaCore()
        {
            if (this.volumeByPrice.Count == 0)
                return;

            var prices = this.volumeByPrice.Keys.ToArray();
            int pocIndex = Array.IndexOf(prices, this.POC);
            if (pocIndex < 0)
                return;

            double target = this.totalVolume * this.volumeAreaPercent / 100d;
            double accumulated = this.volumeByPrice[this.POC];
            int top = pocIndex;
            int bottom = pocIndex;

            while (accumulated < target && (top < prices.Length - 1 || bottom > 0))
            {
                double above = top < prices.Length - 1 ? this.volumeByPrice[prices[top + 1]] : double.NegativeInfinity;
                double below = bottom > 0 ? this.volumeByPrice[prices[bottom - 1]] : double.NegativeInfinity;

                if (above >= below)
                {
                    top++;
                    accumulated += above;
                }
                else
                {
                    bottom--;
                    accumulated += below;
                }
            }

            this.TopArea = prices[top];
            this.BottomArea = prices[bottom];
        }
    }
}
