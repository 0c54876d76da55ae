/*
 * Carries the symbol, value formatter and largest ask/bid size that market-depth table rows share
 * for formatting and bar scaling; setters are internal to the assembly.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

namespace ChartPanel.PowerTrades
{
    internal class CommonMDSetting
    {
        public Symbol Symbol { get; internal set; }

        public IFormattedValueProvider FormattedValueProvider { get; internal set; }

        public double MaxAskBidSize { get; internal set; }
    }
}
