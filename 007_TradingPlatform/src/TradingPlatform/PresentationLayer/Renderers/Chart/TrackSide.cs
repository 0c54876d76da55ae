/*
 * Sides to track: none, left or right.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum TrackSide
    { 
        None,
        Left,
        Right
    }
}
