/*
 * How a line drawing extends past its points. The values are set explicitly, so NoRay is 0, Ray 1,
 * DoubleRay 2, LeftRay 3 and RightRay 4.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum DrawingRayType
    {
        NoRay, // Used for segment
        DoubleRay = 2, // |---------|---------- or ----------|--------|
        LeftRay, // |--------- or ----------|                
        RightRay, // ----------| or |---------- 
        Ray = 1
    }
}
