/*
 * Carries the state for choosing a history time frame: the current aggregation and date range, a
 * screen position, and a callback that receives the chosen aggregation and range together.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    using System;
    using System.Drawing;
    using BusinessLayer;
    using BusinessLayer.Utils;

    public class TimeFrameParameters
    {
        public HistoryAggregation Aggregation
        {
            get => this._aggregation;
            set => this._aggregation = value;
        }

        public Action<HistoryAggregation, DateTimeRange> OnSelectedValueCallback
        {
            get => this._onSelectedValueCallback;
            set => this._onSelectedValueCallback = value;
        }

        /// <summary>
        /// System.Drawing.Point is a value type, so the position is (0, 0) until it is set.
        /// </summary>
        public Point Position
        {
            get => this._position;
            set => this._position = value;
        }

        public DateTimeRange Range
        {
            get => this._range;
            set => this._range = value;
        }

        private HistoryAggregation _aggregation;
        private Action<HistoryAggregation, DateTimeRange> _onSelectedValueCallback;
        private Point _position;
        private DateTimeRange _range;
    }
}
