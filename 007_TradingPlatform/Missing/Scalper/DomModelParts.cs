// The DOM ladder model's (DOMDataModelBase) helpers absent from the repository, written from its calls: the recent
// trades' cumulative levels and the book's liquidity changes (the repository's RecentCumulativeLevelsCalculator/LiquidityChangesCalculator under the
// model's names), the position-in-queue calculator, the session high/low
// reader, the VWAP reader and the settings group ids.
namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    /// <summary>The ids of the model's settings groups.</summary>
    internal static class ChartsIds
    {
        public const string RecentCumulativeLevelsCache = nameof(RecentCumulativeLevelsCache);
        public const string LiquidityChanges = nameof(LiquidityChanges);
        public const string VwapIndicator = nameof(VwapIndicator);
    }

    /// <summary>Base of the caches that follow the model's symbol.</summary>
    internal abstract class SymbolCacheBase : IDisposable
    {
        private Symbol symbol;

        public Symbol CurrentSymbol
        {
            get => symbol;
            set
            {
                if (symbol != null)
                    symbol.NewLast -= OnLast;
                symbol = value;
                Clear();
                if (symbol != null)
                    symbol.NewLast += OnLast;
            }
        }

        public virtual IList<SettingItem> Settings { get => new List<SettingItem>(); set { } }

        protected virtual void OnLast(Symbol symbol, Last last) { }

        protected abstract void Clear();

        /// <summary>Called on the model's timer.</summary>
        public virtual void UpdateCache() { }

        public void Dispose() => CurrentSymbol = null;
    }

    /// <summary>The volumes traded at each price since a reset, by side: the repository's RecentCumulativeLevelsCalculator under the
    /// names the DOM model and controls call.</summary>
    internal partial class RecentCumulativeLevelsCache : 난.RecentCumulativeLevelsCalculator
    {
        public RecentCumulativeLevelsCache(DOMDataModelBase model, DeltaCalculationTypeWithDefault deltaCalculation)
            : base(model, deltaCalculation)
        {
        }

        /// <summary>Called on the model's timer (the time resetter's check).</summary>
        public void UpdateCache() => this.냯();

        public void ResetCache(RecentCumulativeLevelType levelTypes) => this.낿(levelTypes);

        public double GetTotal(RecentCumulativeLevelType levelType) => this.낒(levelType);

        /// <summary>The buy (ask side) and sell (bid side) volumes at a price.</summary>
        public bool TryGetLevel(double price, out (double Buy, double Sell) level)
        {
            level = default;
            if (!this.낿(price, out TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations.PreparedValues item))
                return false;
            level = (item.Ask.Cumulative, item.Bid.Cumulative);
            return true;
        }
    }

    /// <summary>The size changes of each book level: the repository's LiquidityChangesCalculator under the
    /// names the DOM model calls.</summary>
    internal partial class LiquidityChangesCache : 난.LiquidityChangesCalculator
    {
        public LiquidityChangesCache(DOMDataModelBase model)
            : base(model)
        {
        }

        public void AddItem(ScalperDataItemBase item) => this.Update(item);

        /// <summary>Called on the model's timer (the time resetter's check).</summary>
        public void UpdateCache() => this.CheckTimeReset();

        /// <summary>The sum of a side's size changes at a price since the last reset, as added (positive) or taken (negative).</summary>
        public bool TryGetChange(ScalperDataItemType type, double price, out (double Added, double Removed) change)
        {
            change = default;
            if (!this.TryGetLevel(price, out 너.LiquidityLevel level) || type != ScalperDataItemType.Ask && type != ScalperDataItemType.Bid)
                return false;
            double sum = (type == ScalperDataItemType.Ask ? level.Ask : level.Bid).Cumulative;
            change = (Math.Max(sum, 0), Math.Max(-sum, 0));
            return true;
        }
    }

    internal enum PositionInQueueType
    {
        None,
        MaxVolume,
        AverageVolume,
        MedianVolume,
        RealOrdersVolume,
        MicroPrice,
    }

    internal enum PositionInQueueDisplayingType
    {
        Column,
        Indicator,
    }

    /// <summary>
    /// Estimates an order's place in the queue of its price level: the book's size at the price when the order came,
    /// reduced by the trades at that price since.
    /// </summary>
    internal abstract class PositionInQueueCalculatorBase : IDisposable
    {
        protected readonly DOMDataModelBase Model;

        public PositionInQueueType Type { get; }

        protected PositionInQueueCalculatorBase(PositionInQueueType type, DOMDataModelBase model)
        {
            Type = type;
            Model = model;
        }

        /// <summary>The calculator of a type (none for None).</summary>
        public static PositionInQueueCalculatorBase Create(PositionInQueueType type, DOMDataModelBase model)
            => type == PositionInQueueType.None ? null : new PositionInQueueCalculator(type, model);

        public abstract double GetVolumeAhead(Order order);

        public virtual void Dispose() { }
    }

    internal class PositionInQueueCalculator : PositionInQueueCalculatorBase
    {
        private readonly ConcurrentDictionary<string, double> ahead = new();

        public PositionInQueueCalculator(PositionInQueueType type, DOMDataModelBase model) : base(type, model)
        {
            if (model.Symbol != null)
                model.Symbol.NewLast += OnLast;
        }

        public override double GetVolumeAhead(Order order)
        {
            if (order?.Symbol == null)
                return double.NaN;
            return ahead.GetOrAdd(order.Id, _ =>
            {
                var book = order.Symbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections();
                var side = order.Side == Side.Buy ? book.Bids : book.Asks;
                return side.FirstOrDefault(l => l.Price == order.Price)?.Size ?? 0;
            });
        }

        private void OnLast(Symbol symbol, Last last)
        {
            foreach (var order in Core.Instance.Orders.Where(o => o.Symbol == symbol && o.Price == last.Price))
                if (ahead.TryGetValue(order.Id, out var volume))
                    ahead[order.Id] = Math.Max(0, volume - last.Size);
        }

        public override void Dispose()
        {
            if (Model.Symbol != null)
                Model.Symbol.NewLast -= OnLast;
        }
    }

    /// <summary>The high and low of the symbol's current day, read from its minute history and kept up with its trades.</summary>
    internal class SessionHighLowReaderBySession : IDisposable
    {
        public ISessionsContainer SessionsContainer { get; set; }
        public Symbol Symbol { get; set; }
        public bool Enable { get; set; }
        public ChartHistoryType HistoryType { get; set; } = ChartHistoryType.Default;
        public bool NoData { get; private set; } = true;
        public double CurrentHigh { get; private set; } = double.NaN;
        public double CurrentLow { get; private set; } = double.NaN;

        public Task ReloadAsync() => Task.Run(() =>
        {
            var symbol = Symbol;
            NoData = true;
            CurrentHigh = CurrentLow = double.NaN;
            if (!Enable || symbol == null)
                return;
            try
            {
                var type = HistoryType switch
                {
                    ChartHistoryType.ByBid => BusinessLayer.HistoryType.Bid,
                    ChartHistoryType.Default => symbol.HistoryType,
                    _ => BusinessLayer.HistoryType.Last,
                };
                var history = symbol.GetHistory(Period.MIN1, type, DateTime.UtcNow.Date);
                var bars = Enumerable.Range(0, history?.Count ?? 0).Select(i => history[i, SeekOriginHistory.Begin]).OfType<HistoryItemBar>().ToList();
                if (bars.Count > 0)
                {
                    CurrentHigh = bars.Max(b => b.High);
                    CurrentLow = bars.Min(b => b.Low);
                    NoData = false;
                }
            }
            catch
            {
                // no history: the model shows the symbol's own high and low
            }
        });

        /// <summary>Widens the range with the symbol's last price.</summary>
        public void UpdateCurrentSessionHighLow()
        {
            var last = Symbol?.Last ?? double.NaN;
            if (!Enable || NoData || double.IsNaN(last))
                return;
            if (last > CurrentHigh) CurrentHigh = last;
            if (last < CurrentLow) CurrentLow = last;
        }

        public void Dispose() => Symbol = null;
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    /// <summary>Hidden string holder the DOM model reads its high/low source captions from (texts absent: markers).</summary>
    internal static class AppPLuginStrings
    {
        public const string Symbol = "{AppPLuginStrings.Symbol}";
        public const string Session = "{AppPLuginStrings.Session}";
    }

}
