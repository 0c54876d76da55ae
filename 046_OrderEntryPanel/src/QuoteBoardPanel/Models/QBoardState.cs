using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace QuoteBoardPanel.Models
{
    /// <summary>
    /// Changing these values takes effect on the view only when the panel is rebuilt through
    /// ReplacePanel.
    /// </summary>
    internal sealed class QBoardState
    {
        /// <summary>
        /// Maximum of bars what will be rendered.
        /// </summary>
        public int QuantityOfBars { get; set; }
        /// <summary>
        /// Style of the bar to visualize on quote  board.
        /// </summary>
        public BarItem Style { get; set; }
        /// <summary>
        /// The time range of each bar rendered on the quote board.
        /// </summary>
        public Range Range { get; set; }
        /// <summary>
        /// Symbol which history will be dysplyed.
        /// </summary>
        public Symbol Symbol { get; set; }
        /// <summary>
        /// Text color.
        /// </summary>
        public Color TextColor { get; set; }
    }
}
