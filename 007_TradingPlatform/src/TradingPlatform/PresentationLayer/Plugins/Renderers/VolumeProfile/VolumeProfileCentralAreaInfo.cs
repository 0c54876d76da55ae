/*
 * Holds a float horizontal position and width, with no other behavior.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;

internal class VolumeProfileCentralAreaInfo
{
    internal float X { get; set; }
    internal float Width { get; set; }
}
