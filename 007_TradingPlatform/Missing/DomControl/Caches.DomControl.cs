// DOM control: what DOMControl asks of the model's caches (Missing/Scalper) and of ScalperStrings
// (Missing/Ladder): resets by side. (Whether a shown column feeds on them is the calculators' own HasActiveClients: the DOM columns
// dropped the written one that hid it, so the caches never heard of it.)
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    internal partial class RecentCumulativeLevelsCache
    {
        /// <summary>The volumes traded at a price (the last-trade columns' name).</summary>
        public bool TryGetValue(double price, out TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations.PreparedValues level) => this.낿(price, out level);

        /// <summary>The same, under the ScalperPriceLadder columns' name.</summary>
        public bool TryGetEntry(double price, out TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations.PreparedValues level) => this.낿(price, out level);
    }

    /// <summary>The book-changes columns' provider (ILiquidityLevelsProvider): a price's level and all levels.</summary>
    internal partial class LiquidityChangesCache : 난.ILiquidityLevelsProvider
    {
        bool 난.ILiquidityLevelsProvider.낿(double price, out 너.LiquidityLevel level) => TryGetLevel(price, out level);

        IEnumerable<너.LiquidityLevel> 난.ILiquidityLevelsProvider.냬() => GetLevels();

        /// <summary>Drops the changes counted for the side(s) of the cumulative, number and change columns.</summary>
        public void ResetCache(bool cumulative, bool numbers, bool liquidityChanges, ScalperLiquidityChangesDataType type)
            => ResetValues(cumulative, numbers, liquidityChanges, type);
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    public static partial class ScalperStrings
    {
        // Keys of the order columns' SL/TP entries (order id + suffix [+ level]): the ids the SL and TP tools (src/_/ScalperStopLossTool.cs,
        // ScalperTakeProfitTool.cs) give themselves, from the hidden tables (markers).
        public static string Separator() => g.qf.넌냷();
        public static string StopLossKey() => Scalper.OnpaStrings.SLApproxPrice;
        public static string TakeProfitKey() => g.qf.낭낳();
        public static string StopLossSuffix() => Separator() + StopLossKey();
        public static string TakeProfitSuffix() => Separator() + TakeProfitKey();
        public static string CallerSuffix() => Separator() + nameof(CallerSuffix);

        /// <summary>The order columns' font: the program's default font.</summary>
        public static string FontFamilyName() => TradingPlatform.BusinessLayer.Core.Instance.DefaultFontName;
    }
}
