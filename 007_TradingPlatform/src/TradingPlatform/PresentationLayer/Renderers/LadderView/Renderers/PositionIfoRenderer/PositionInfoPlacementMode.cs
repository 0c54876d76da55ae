using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    /// <summary>
    /// Position info placement mode enum.
    /// </summary>
    public enum PositionInfoPlacementMode
    {
        /// <summary>
        /// Vertical placement of the position info block; Description gives the caption.
        /// </summary>
        [Description("Top")]
        Top,
        [Description("Bottom")]
        Bottom
    }
}
