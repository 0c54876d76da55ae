/*
 * Holds the binding keys for the chart's drawings price adjustment and its offset. The strings are
 * the same as the two drawing keys in FuturesRolloverBinding.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using FuturesRolloverScreen.Models;
using FuturesRolloverScreen.Helpers;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ChartPanel.AdditionalScreens.FuturesRolloverScreen
{
    static class ChartFuturesRolloverBinding
    {
        public const string DRAWINGS_PRICE_ADJUSTMENT = "drawingsPriceAdjustment";
        public const string DRAWINGS_PRICE_ADJUSTMENT_OFFSET = "drawingsPriceAdjustmentOffset";
    }
}
