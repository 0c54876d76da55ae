using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// The main window's price-levels layer: each level switched on (the price-scale menu's flags) is drawn as a line
    /// across the window with its label and price. The day's levels and the previous settlement are the symbol's, the
    /// price limits its last day bar's; the previous day's, the weeks' and the months' come from its daily history
    /// (from the previous month's first day), reloaded when the symbol or the day changes. Each level's look is the
    /// chart's <see cref="PriceLevelItem"/> of its <see cref="HighLowType"/>.
    /// </summary>
    public partial class ChartPriceLevelsRenderer : ChartBaseRenderer
    {
        protected readonly Chart chart;

        private readonly Dictionary<HighLowType, PriceLevelItem> items = new();
        private Dictionary<HighLowType, double> historyLevels = new();
        private Symbol daySymbol;
        private DayBar lastDayBar;
        private (Symbol symbol, DateTime day) loaded;

        public ChartPriceLevelsRenderer(Chart chart) => this.chart = chart;

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            Symbol symbol = chart.Model?.Symbol;
            if (!Visible || symbol == null || !IsAnyPriceLevelActive())
                return;
            WatchDayBars(symbol);
            Rectangle rect = window.ClientRectangle;
            foreach (var (type, price) in Levels(symbol))
            {
                if (double.IsNaN(price) || double.IsInfinity(price))
                    continue;
                int y = (int)window.PointsConverter.GetScreenY(price);
                if (y < rect.Top || y > rect.Bottom)
                    continue;
                PriceLevelItem item = Item(type);
                gr.DrawLine(item.LinePen, rect.Left, y, rect.Right, y);
                string text = item.Label + " " + symbol.FormatPrice(price);
                SizeF size = gr.MeasureString(text, item.LabelFont);
                gr.FillRectangle(item.LabelBrush, rect.Left, y - size.Height, size.Width, size.Height);
                using var textBrush = new SolidBrush(item.LabelFontColor);
                gr.DrawString(text, item.LabelFont, textBrush, rect.Left, y - size.Height);
            }
        }

        /// <summary>The switched-on levels with their prices (NaN where the symbol or its history has none yet).</summary>
        private IEnumerable<(HighLowType, double)> Levels(Symbol symbol)
        {
            var levels = new List<(HighLowType, double)>();
            void Add(bool visible, HighLowType type, double price)
            {
                if (visible)
                    levels.Add((type, price));
            }
            Add(HighVisible, HighLowType.High, symbol.High);
            Add(LowVisible, HighLowType.Low, symbol.Low);
            Add(MiddlePriceVisible, HighLowType.Middle, (symbol.High + symbol.Low) / 2);
            Add(OpenPriceVisible, HighLowType.Open, symbol.Open);
            Add(PrevCloseVisible, HighLowType.PrevClose, symbol.PrevClose);
            Add(PrevSettlementPriceVisible, HighLowType.PrevSettlementPrice, symbol.PrevSettlement);
            Add(PriceLimitHighVisible, HighLowType.TopPriceLimit, lastDayBar?.TopPriceLimit ?? double.NaN);
            Add(PriceLimitLowVisible, HighLowType.BottomPriceLimit, lastDayBar?.BottomPriceLimit ?? double.NaN);

            LoadHistoryLevels(symbol);
            var history = historyLevels;
            double Of(HighLowType type) => history.TryGetValue(type, out double price) ? price : double.NaN;
            // the current week's and month's extremes follow the day's own as it trades
            double High(HighLowType type) => double.IsNaN(symbol.High) ? Of(type) : Math.Max(Of(type), symbol.High);
            double Low(HighLowType type) => double.IsNaN(symbol.Low) ? Of(type) : Math.Min(Of(type), symbol.Low);
            // a range's levels: its high, low, their middle and its first open
            void AddRange(bool high, bool low, bool middle, bool open, HighLowType h, HighLowType l, HighLowType m, HighLowType o, bool withDay)
            {
                double hi = withDay ? High(h) : Of(h), lo = withDay ? Low(l) : Of(l);
                Add(high, h, hi);
                Add(low, l, lo);
                Add(middle, m, (hi + lo) / 2);
                Add(open, o, Of(o));
            }
            AddRange(PrevHighVisible, PrevLowVisible, PrevMiddlePriceVisible, PrevOpenPriceVisible, HighLowType.PrevHigh, HighLowType.PrevLow, HighLowType.PrevMiddle, HighLowType.PrevOpen, false);
            AddRange(WeekHighVisible, WeekLowVisible, WeekMiddleVisible, WeekOpenVisible, HighLowType.WeekHigh, HighLowType.WeekLow, HighLowType.WeekMiddle, HighLowType.WeekOpen, true);
            AddRange(PrevWeekHighVisible, PrevWeekLowVisible, PrevWeekMiddleVisible, PrevWeekOpenVisible, HighLowType.PrevWeekHigh, HighLowType.PrevWeekLow, HighLowType.PrevWeekMiddle, HighLowType.PrevWeekOpen, false);
            AddRange(MonthHighVisible, MonthLowVisible, MonthMiddleVisible, MonthOpenVisible, HighLowType.MonthHigh, HighLowType.MonthLow, HighLowType.MonthMiddle, HighLowType.MonthOpen, true);
            AddRange(PrevMonthHighVisible, PrevMonthLowVisible, PrevMonthMiddleVisible, PrevMonthOpenVisible, HighLowType.PrevMonthHigh, HighLowType.PrevMonthLow, HighLowType.PrevMonthMiddle, HighLowType.PrevMonthOpen, false);
            return levels;
        }

        /// <summary>Starts loading the symbol's daily history once per symbol and day; until it is in, those levels are NaN.</summary>
        private void LoadHistoryLevels(Symbol symbol)
        {
            DateTime today = Core.Instance.TimeUtils.DateTimeUtcNow.Date;
            if (loaded == (symbol, today))
                return;
            loaded = (symbol, today);
            historyLevels = new Dictionary<HighLowType, double>();
            Task.Run(() =>
            {
                try
                {
                    var monthStart = new DateTime(today.Year, today.Month, 1, 0, 0, 0, DateTimeKind.Utc);
                    using HistoricalData history = symbol.GetHistory(new HistoryRequestParameters
                    {
                        Aggregation = new HistoryAggregationTime(Period.DAY1, symbol.HistoryType),
                        FromTime = monthStart.AddMonths(-1),
                    });
                    var bars = history.OfType<HistoryItemBar>().OrderBy(b => b.TicksLeft).ToList();
                    var weekStart = today.AddDays(-(((int)today.DayOfWeek + 6) % 7));
                    var prevDay = bars.Where(b => b.TimeLeft.Date < today).Select(b => b.TimeLeft.Date).DefaultIfEmpty().Max();
                    var levels = new Dictionary<HighLowType, double>();
                    void Range(DateTime from, DateTime to, HighLowType high, HighLowType low, HighLowType open)
                    {
                        var range = bars.Where(b => b.TimeLeft >= from && b.TimeLeft < to).ToList();
                        if (range.Count == 0)
                            return;
                        levels[high] = range.Max(b => b.High);
                        levels[low] = range.Min(b => b.Low);
                        levels[open] = range[0].Open;
                    }
                    Range(prevDay, prevDay.AddDays(1), HighLowType.PrevHigh, HighLowType.PrevLow, HighLowType.PrevOpen);
                    Range(weekStart, DateTime.MaxValue, HighLowType.WeekHigh, HighLowType.WeekLow, HighLowType.WeekOpen);
                    Range(weekStart.AddDays(-7), weekStart, HighLowType.PrevWeekHigh, HighLowType.PrevWeekLow, HighLowType.PrevWeekOpen);
                    Range(monthStart, DateTime.MaxValue, HighLowType.MonthHigh, HighLowType.MonthLow, HighLowType.MonthOpen);
                    Range(monthStart.AddMonths(-1), monthStart, HighLowType.PrevMonthHigh, HighLowType.PrevMonthLow, HighLowType.PrevMonthOpen);
                    if (loaded == (symbol, today))
                        historyLevels = levels;
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            });
        }

        /// <summary>Keeps the chart symbol's last day bar (its price limits).</summary>
        private void WatchDayBars(Symbol symbol)
        {
            if (daySymbol == symbol)
                return;
            if (daySymbol != null)
                daySymbol.NewDayBar -= OnNewDayBar;
            lastDayBar = null;
            daySymbol = symbol;
            daySymbol.NewDayBar += OnNewDayBar;
        }

        private void OnNewDayBar(Symbol symbol, DayBar dayBar) => lastDayBar = dayBar;

        private PriceLevelItem Item(HighLowType type)
        {
            lock (items)
            {
                if (!items.TryGetValue(type, out var item))
                    items[type] = item = new PriceLevelItem(type.ToString(), type.ToString(), type.ToString());
                return item;
            }
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            lock (items)
                foreach (var item in items.Values)
                    item.OnThemeChanged();
        }

        public override void Localize()
        {
            base.Localize();
            lock (items)
                foreach (var item in items.Values)
                    item.Localize();
        }

        public override void Dispose()
        {
            if (daySymbol != null)
                daySymbol.NewDayBar -= OnNewDayBar;
            daySymbol = null;
            base.Dispose();
        }
    }
}
