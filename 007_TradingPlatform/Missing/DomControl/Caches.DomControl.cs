// DOM control (h/domcontrol): what DOMControl asks of the model's caches (Missing/Scalper) and of ScalperStrings
// (Missing/Ladder): resets by side and whether a shown column feeds on them.
using System.Linq;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    internal partial class RecentCumulativeLevelsCache
    {
        /// <summary>A shown column reads the cache (the control sets it when columns are shown or hidden).</summary>
        public bool HasActiveClients { get; set; }

        /// <summary>Starts counting over: Last clears every level, Ask the volume bought (traded at the ask), Bid the volume sold.</summary>
        public void ResetCache(RecentCumulativeLevelType types)
        {
            if ((types & RecentCumulativeLevelType.Last) != 0)
            {
                Clear();
                return;
            }
            foreach (var key in levels.Keys.ToArray())
                levels.AddOrUpdate(key, _ => (0, 0), (_, v) => ((types & RecentCumulativeLevelType.Ask) != 0 ? 0 : v.Buy, (types & RecentCumulativeLevelType.Bid) != 0 ? 0 : v.Sell));
        }
    }

    internal partial class LiquidityChangesCache
    {
        public bool HasActiveClients { get; set; }

        /// <summary>Drops the changes counted for the side(s); the cumulative, number and change columns read the one store
        /// of added/removed sizes, so any of the three flags clears it.</summary>
        public void ResetCache(bool cumulative, bool numbers, bool liquidityChanges, ScalperLiquidityChangesDataType type)
        {
            if (!cumulative && !numbers && !liquidityChanges)
                return;
            foreach (var key in changes.Keys.ToArray())
                if (type == ScalperLiquidityChangesDataType.BidAsk
                    || (type == ScalperLiquidityChangesDataType.Bid && key.Item1 == ScalperDataItemType.Bid)
                    || (type == ScalperLiquidityChangesDataType.Ask && key.Item1 == ScalperDataItemType.Ask))
                    changes.TryRemove(key, out _);
        }
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    public static partial class ScalperStrings
    {
        // Keys of the order columns' SL/TP entries (order id + suffix [+ level]); each is its own name, as the keys above.
        public static string Separator() => "_";
        public static string StopLossKey() => nameof(StopLossKey);
        public static string TakeProfitKey() => nameof(TakeProfitKey);
        public static string StopLossSuffix() => Separator() + StopLossKey();
        public static string TakeProfitSuffix() => Separator() + TakeProfitKey();
        public static string CallerSuffix() => Separator() + nameof(CallerSuffix);

        /// <summary>The order columns' font: the program's default font.</summary>
        public static string FontFamilyName() => TradingPlatform.BusinessLayer.Core.Instance.DefaultFontName;
    }
}
