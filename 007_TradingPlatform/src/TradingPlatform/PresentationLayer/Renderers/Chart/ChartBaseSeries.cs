namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System;

    /// <summary>
    /// The base class of all series
    /// </summary>
    public class ChartBaseSeries : ISeries, IDisposable
    {
        /// <summary>
        /// Returns value of the indicator
        /// </summary>
        /// <param name="index">index</param>
        /// <param name="level">level</param>
        public virtual double GetValue(int index, int level)
        {
            // The base series has no data, so every index and level returns 0.
            return 0d;
        }

        /// <summary>
        /// Returns number of historical items
        /// </summary>
        public virtual int Count => 0;

        /// <summary>
        /// Returns length of the series
        /// </summary>
        public virtual int Length => 0;

        /// <summary>
        /// close all access to the memory and prepaire for destroing
        /// </summary>
        public virtual void Dispose()
        {
        }
    }
}
