/*
 * Picks the screen point converter: the snapping one when useSnap is true, otherwise
 * ScreenPointsConverterEmpty, both returned through IScreenPointsConverter.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Serialization;
using TradingPlatform.PresentationLayer.Tools.Chart;
using TradingPlatform.PresentationLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ScreenPointsConverterFactory
    {
        public static IScreenPointsConverter GetScreenPointsConverter(bool useSnap)
        {
            // The cast gives both branches a common type.
            var converter =
                useSnap
                    ? new ScreenPointsConverterSnap()
                    : (IScreenPointsConverter)new ScreenPointsConverterEmpty();
            return converter;
        }
    }
}
