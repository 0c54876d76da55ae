using QuoteBoardPanel.Models;
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace QuoteBoardPanel.Models
{
    /// <summary>
    /// This class represents an api mesaage what is passing from panel side to view code side for updating quote board view.
    /// </summary>
    internal class Request
    {
        /// <summary>
        /// Unique identifier what is presenting each board.
        /// <para/> This identifier is used between sides (Panel and View) for association when the requst is processed.
        /// </summary>
        public Guid ID { get; private set; }

        /// <summary>
        /// Type of the request.
        /// <para/><code>Update</code> - request for updating the view.
        /// </summary>
        public QRequestType Type { get; private set; }

        /// <summary>
        /// Style of the bar to visualize on quote  board.
        /// </summary>
        public BarItem Style { get; set; }

        /// <summary>
        /// The time range of each bar rendered on the quote board.
        /// </summary>
        public Range Range { get; set; }

        /// <summary>
        /// Symbol, what represent all business data for rendering on the Quote board item.
        /// </summary>
        public Symbol Symbol { get; set; }

        /// <summary>
        /// Color of text, what will be used to drawing text on Quote board item.
        /// </summary>
        public Color TextColor { get; set; }

        /// <summary>
        /// Collection with visualization paramters. 
        /// <para/>Key - value type of an allowed symbol price.
        /// <para/>Value - indicates "Display info" and "Overall view" should display an appropriate info or not.
        /// </summary>
        public Dictionary<QValueType, bool> Values { get; set; }
        #region Construction

        /// <summary>
        /// Constructor with default collection for displaying.
        /// <para/>Each "Display info" checkbox takes the current state of its price info.
        /// </summary>
        public Request(Guid id, QRequestType type)
        {
            // Also used as the board key on the view side, so it must match QBoard.Id.
            ID = id;
            Type = type;
            Style = BarItem.Candle;
            Range = Range.Day1;
            // Defaults are Candle, one day and the theme info colour. FromModel overwrites these.
            TextColor = Application.Instance.Themes.SelectedTheme.InfoColor;

            // Starts with the current shared IsChecked flags, one key per allowed price. Add would
            // throw on a duplicate value type.
            Values = new Dictionary<QValueType, bool>();
            foreach (var pi in PriceInfo.GetAllowedSymbolPrices())
                Values.Add(pi.ValueType, pi.IsChecked);
        }
        #endregion

        /// <summary>
        /// Transformation model for update to request
        /// </summary> 
        internal static Request FromModel(QBoard board)
        {
            // Copies only the board's own values. Add throws if the board holds two entries with
            // the same value type.
            var values = new Dictionary<QValueType, bool>();

            foreach (var item in board.Values)
                values.Add(item.Info.ValueType, item.Info.IsChecked);

            return new Request(board.Id, QRequestType.Update)
            {
                Symbol = board.State.Symbol,
                Range = board.State.Range,
                Style = board.State.Style,
                TextColor = board.State.TextColor,
                Values = values
            };
        }
    }
}
