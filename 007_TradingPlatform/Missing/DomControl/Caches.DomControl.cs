// DOM control (h/domcontrol): what DOMControl asks of the model's caches (Missing/Scalper) and of ScalperStrings
// (Missing/Ladder): resets by side and whether a shown column feeds on them.
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    internal partial class RecentCumulativeLevelsCache
    {
        /// <summary>A shown column reads the cache (the control sets it when columns are shown or hidden).</summary>
        public bool HasActiveClients { get; set; }
    }

    internal partial class LiquidityChangesCache
    {
        public bool HasActiveClients { get; set; }

        /// <summary>Drops the changes counted for the side(s) of the cumulative, number and change columns.</summary>
        public void ResetCache(bool cumulative, bool numbers, bool liquidityChanges, ScalperLiquidityChangesDataType type)
            => ResetValues(cumulative, numbers, liquidityChanges, type);
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    public static partial class ScalperStrings
    {
        // Keys of the order columns' SL/TP entries (order id + suffix [+ level]): the ids the SL and TP tools (src/_/__.cs,
        // 0.ScalperOrderTool.cs) give themselves, from the hidden tables (markers).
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
