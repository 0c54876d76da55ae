// Volume profile: the pieces the DOM model's two level caches of the repository name and nothing
// holds, written from them: the recent cumulative levels cache RecentCumulativeLevelsCalculator (src/_/RecentCumulativeLevelsCalculator.cs: traded volume per price
// by side since a reset, with its time resetter TimeResetter) and LiquidityChangesCalculator (size added to/taken from each book
// level). 너냋 = their calculator base (LiquidityCalculatorBase under the hook name RecentCumulativeLevelsCalculator overrides); ResetType = how values are
// reset (never, after a time, after a number of trades, at a new trading day); IResetter = a resetter (handlers told when it
// triggers, restart, trades fed to it), TradesCountResetter = the trades-count resetter, TradingDayResetter = the new-day resetter (a recent cumulative
// level and its side are the built PreparedValues/RecentFilledData, RecentCumulativeLevelsCalculator's calls renamed); LiquidityLevel/LiquiditySideChanges = a liquidity level and its side; TickOffsets.CountTicks = ticks in a price distance.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace 너
{
    internal enum ResetType
    {
        [Description("None")]
        None,

        [Description("By time")]
        ByTime,

        [Description("By trades count")]
        ByTradesCount,

        [Description("By trading day")]
        ByTradingDay,
    }

    /// <summary>A resetter: tells its handlers when values are to be reset.</summary>
    internal interface IResetter
    {
        void 낿(Action<IResetter> handler);

        void 낒(Action<IResetter> handler);

        /// <summary>Restarts (from now, or from no trades).</summary>
        void 낒();

        /// <summary>A trade of the symbol.</summary>
        void 낿(Last last);
    }

    /// <summary>The calculator base with the hook RecentCumulativeLevelsCalculator overrides (told the previous calculate state).</summary>
    internal abstract class 너냋 : LiquidityCalculatorBase
    {
        protected override void OnCanCalculateChanged(bool previousCanCalculate) => this.낿(previousCanCalculate);

        protected abstract void 낿(bool canCalculate);
    }

    /// <summary>A liquidity level: the changes of the ask and bid sizes at a price.</summary>
    internal class LiquidityLevel
    {
        public LiquiditySideChanges Ask { get; } = new LiquiditySideChanges();

        public LiquiditySideChanges Bid { get; } = new LiquiditySideChanges();
    }

    /// <summary>A side's size changes: the last size seen, the last change, the count of changes and their sum.</summary>
    internal class LiquiditySideChanges
    {
        public double PrevSize { get; set; }

        public double ChangeSize { get; set; }

        public int LiquidityChangesCount { get; set; }

        public double Cumulative { get; set; }

        /// <summary>Resets the sum of changes.</summary>
        public void 낭() => this.Cumulative = 0;

        /// <summary>Resets the count of changes.</summary>
        public void 낒() => this.LiquidityChangesCount = 0;

        /// <summary>Resets the last change.</summary>
        public void 낿() => this.ChangeSize = 0;
    }
}

namespace 난
{
    /// <summary>Triggers after a number of trades.</summary>
    internal class TradesCountResetter : 너.IResetter, IDisposable, ICustomizable
    {
        private const string TradesCountKey = "ResetTradesCount";
        private event Action<너.IResetter> Triggered;
        private int count;

        internal int TradesCount { get; set; } = 1000;

        public void 낿(Action<너.IResetter> handler) => this.Triggered += handler;

        public void 낒(Action<너.IResetter> handler) => this.Triggered -= handler;

        public void 낒() => this.count = 0;

        public void 낿(Last last)
        {
            if (++this.count < this.TradesCount)
                return;
            this.Triggered?.Invoke(this);
            this.낒();
        }

        public IList<SettingItem> Settings
        {
            get => new List<SettingItem> { new SettingItemInteger(TradesCountKey, this.TradesCount, 30) { Minimum = 1, Text = loc._(TradesCountKey) } };
            set
            {
                if (value.GetItemByName(TradesCountKey) is SettingItem item && item.Value != null)
                    this.TradesCount = Math.Max(1, Convert.ToInt32(item.Value));
            }
        }

        public void Dispose()
        {
        }
    }

    /// <summary>Triggers at the first trade of a new (UTC) trading day of the symbol.</summary>
    internal class TradingDayResetter : 너.IResetter, IDisposable, ICustomizable
    {
        private event Action<너.IResetter> Triggered;
        private DateTime day;

        public Symbol CurrentSymbol { get; set; }

        public void 낿(Action<너.IResetter> handler) => this.Triggered += handler;

        public void 낒(Action<너.IResetter> handler) => this.Triggered -= handler;

        public void 낒() => this.day = default;

        public void 낿(Last last)
        {
            var tradeDay = last.Time.Date;
            if (this.day != default && tradeDay > this.day)
                this.Triggered?.Invoke(this);
            if (tradeDay > this.day)
                this.day = tradeDay;
        }

        public IList<SettingItem> Settings
        {
            get => new List<SettingItem>();
            set { }
        }

        public void Dispose()
        {
        }
    }

    internal static class DeltaCalculationTypeWithDefaultExtensions
    {
        public static DeltaCalculationType ConvertToDeltaCalculationType(this DeltaCalculationTypeWithDefault deltaCalculation, Symbol symbol)
            => VolumeProfileUtils.ConvertToDeltaCalculationType(deltaCalculation, symbol);
    }
}
