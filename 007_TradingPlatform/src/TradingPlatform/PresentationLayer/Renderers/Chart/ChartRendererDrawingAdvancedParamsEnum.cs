/*
 * Keys for extra drawing parameters; CurrentDrawingType is the only one.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public enum ChartRendererDrawingAdvancedParamsEnum
    {
        CurrentDrawingType
    }
}
