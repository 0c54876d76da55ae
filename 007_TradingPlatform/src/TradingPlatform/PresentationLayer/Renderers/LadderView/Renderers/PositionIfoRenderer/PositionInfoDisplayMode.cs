using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    /// <summary>
    /// Position info display mode enum.
    /// </summary>
    public enum PositionInfoDisplayMode
    {
        /// <summary>
        /// When the position info block is shown; "Display when position" limits it to an open
        /// position.
        /// </summary>
        [Description("Display always")]
        DisplayAlways,
        [Description("Display when position")]
        DisplayWhenPosition,
        [Description("Hide")]
        Hide,
        // 046's DOM trader panel: never shown
        Never = Hide
    }
}
