using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to convert point from screen.
    /// </summary>
    public interface IPointToScreen
    {
        /// <summary>
        /// Convert point to screen coordinates if window startup position setttings is manual.
        /// </summary>
        /// <param name="x">The x-coordinate to convert.</param>
        /// <param name="y">The y-coordinate to convert.</param>
        /// <returns>Screen Point</returns>
        Point PointToScreen(int x, int y);
    }
}
