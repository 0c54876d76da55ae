using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// Order popping mode when closing a position. It is set in Parameters under PopUp.
    /// </summary>
    public enum ScalperPopType
    {
        /// <summary>
        /// Order popping rule used when closing a position; captions come from Description.
        /// </summary>
        [Description("LIFO")]
        LIFO,
        [Description("FIFO")]
        FIFO,
        [Description("Max volume")]
        MaxVolume
    }
}
