using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices.JavaScript;
using TradingPlatform.PresentationLayer.Plugins;

namespace CorrelationMatrixPanel
{
    /// <summary>
    /// One cell of the correlation matrix, with both price series and the time range used.
    /// </summary>
    public class Cell
    {
        /// <summary>
        ///     Primary historical data function that has been calculated;
        ///     i.e. {Symbol - Candle - Connected Symbol - Period.}
        /// </summary>
        public HistoricalData PrimaryHistoricalData { get; internal set; }

        /// <summary>
        ///     Slave historical data function that has been calculated;
        ///     i.e. {Connected Symbol - Candle - Symbol - Period.}
        /// </summary>
        public HistoricalData SlaveHistoricalData { get; internal set; }

        /// <summary>
        /// Price values by time for each side of the pair, filled during calculation.
        /// </summary>
        public Dictionary<DateTime, double> leftData;
        public Dictionary<DateTime, double> rightData;

        /// <summary>
        /// Left time boundary for left data
        /// </summary>
        public DateTime LeftRange { get; set; }

        /// <summary>
        /// Right time boundary for left data
        /// </summary>
        public DateTime RightRange { get; set; }

        public CellState State { get; set; }

        public string TooltipText { get; set; }

        public double Value { get; set; }

        public Cell()
        {
            // NaN means not yet calculated, as opposed to a real correlation of zero.
            Value = double.NaN;

            leftData = new Dictionary<DateTime, double>();
            rightData = new Dictionary<DateTime, double>();

            // Starts at DateTime's default value, its minimum, until a range is set.
            LeftRange = new DateTime();

            TooltipText = string.Empty;
        }
    }
}
