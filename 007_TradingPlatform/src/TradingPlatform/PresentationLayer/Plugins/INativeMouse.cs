using System.Drawing;
using TradingPlatform.BusinessLayer.Native;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to native mouse buttons.
    /// </summary>
    public interface INativeMouse
    {
        /// <summary>
        /// This property is return the cursor position in screen.
        /// </summary>
        Point Position { get; }

        /// <summary>
        /// .This property is provide access to mouse pressed buttons.
        /// </summary>
        NativeMouseButtons Buttons { get; }
    }
}
