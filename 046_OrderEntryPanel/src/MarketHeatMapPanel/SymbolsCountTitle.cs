/*
 * Supplies a title suffix showing the symbol count in parentheses, such as " (12)", updated on an
 * interval; it stays empty until GetSymbolsCount is assigned.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace MarketHeatMapPanel
{
    class SymbolsCountTitle : ICustomPluginTitle
    {
        public Func<int> GetSymbolsCount;
        public string Text => GetSymbolsCount != null ? $" ({GetSymbolsCount()})" : string.Empty;
        public ICustomPluginTitleUpdateType UpdateType => ICustomPluginTitleUpdateType.Interval;
        public ICustomPluginTitleType Type => ICustomPluginTitleType.Suffix;
    }
}
