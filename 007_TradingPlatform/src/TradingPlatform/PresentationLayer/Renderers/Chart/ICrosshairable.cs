/*
 * A chart a crosshair can work with. It gives the price and time scale settings, the time scale
 * rectangle and the current time zone, and has a method that inverts cursor tracking.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface ICrosshairable
    {
        ChartNumberScaleRendererSettings priceScaleRendererSettings { get; }
        ChartBaseScaleRendererSettings timeScaleRendererSettings { get; }
        void TrackCursorInvert();        
        Rectangle TimeScaleRect { get; }
        BusinessLayer.TimeZone CurrentTimeZone { get; }
    }
}
