/*
 * Offers a screen's working area as a snapping target rectangle for windows.
 */
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins;

namespace WPFChromiumCreator;

internal class StickingSourceScreen : IStickingSource
{
    public NativeScreen Screen { get; set; }
    public Rectangle Rectangle => this.Screen.WorkingArea;
}
