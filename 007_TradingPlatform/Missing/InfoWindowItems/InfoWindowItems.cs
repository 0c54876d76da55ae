// Chart centre: the info window's rows the repository lacks (volumes, delta, CVD, OBV, open interest, the
// symbol's day figures, spread, trade counts), written from the info window renderer that lists them. Their labels
// are hidden strings elsewhere: here markers made from the type names.
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace InfoWindowItems
{
    /// <summary>A row whose value is a number taken from the hovered bar or the symbol; NaN shows the empty value.</summary>
    internal abstract class ChartValueItem : InfoWindowCore.InfoWindowItem
    {
        protected ChartValueItem(Chart chart) : base(chart)
        { }

        protected override string LongName => "{" + this.GetType().Name + ".LongName}";

        protected override string ShortName => "{" + this.GetType().Name + ".ShortName}";

        protected abstract double GetValue(InfoWindowData data);

        protected virtual string Format(double value) => this.Symbol.FormatPrice(value);

        protected override string GetFormattedValue(InfoWindowData data)
        {
            if (난.InfoWindowValues.낿(data.BarIndex, this.Series))
                return base.GetFormattedValue(data);
            double value = this.GetValue(data);
            return double.IsNaN(value) ? base.GetFormattedValue(data) : this.Format(value);
        }

        protected IHistoryItem GetBar(int barIndex)
        {
            var history = this.Series?.CashItem?.historicalData;
            int index = this.Series?.GetIndex(barIndex) ?? -1;
            return history == null || index < 0 || index >= history.Count ? null : history[index, SeekOriginHistory.Begin];
        }

        protected VolumeAnalysisItem GetVolumeAnalysis(InfoWindowData data) => this.GetBar(data.BarIndex)?.VolumeAnalysisData?.Total;

        protected string FormatQuantity(double value) =>
            this.chart.FormattedValueProvider.FormatQuantity(value, this.Symbol, Application.Instance.NeedDisplayQuantityInLots(this.Symbol.SymbolType));
    }

    /// <summary>A row of a volume figure of the hovered bar's volume analysis.</summary>
    internal abstract class VolumeAnalysisValueItem : ChartValueItem
    {
        protected VolumeAnalysisValueItem(Chart chart) : base(chart)
        { }

        protected abstract double GetValue(VolumeAnalysisItem item);

        protected override double GetValue(InfoWindowData data) => this.GetVolumeAnalysis(data) is { } item ? this.GetValue(item) : double.NaN;

        protected override string Format(double value) => this.FormatQuantity(value);
    }

    internal class TotalVolumeItem : VolumeAnalysisValueItem
    {
        public TotalVolumeItem(Chart chart) : base(chart) { }
        protected override double GetValue(VolumeAnalysisItem item) => item.Volume;
    }

    // Sells hit the bid, buys lift the ask.
    internal class BidVolumeItem : VolumeAnalysisValueItem
    {
        public BidVolumeItem(Chart chart) : base(chart) { }
        protected override double GetValue(VolumeAnalysisItem item) => item.SellVolume;
    }

    internal class AskVolumeItem : VolumeAnalysisValueItem
    {
        public AskVolumeItem(Chart chart) : base(chart) { }
        protected override double GetValue(VolumeAnalysisItem item) => item.BuyVolume;
    }

    internal class DeltaItem : VolumeAnalysisValueItem
    {
        public DeltaItem(Chart chart) : base(chart) { }
        protected override double GetValue(VolumeAnalysisItem item) => item.BuyVolume - item.SellVolume;
    }

    internal class BidTradesCountItem : VolumeAnalysisValueItem
    {
        public BidTradesCountItem(Chart chart) : base(chart) { }
        protected override double GetValue(VolumeAnalysisItem item) => item.SellTrades;
        protected override string Format(double value) => value.ToString("N0");
    }

    internal class AskTradesCountItem : VolumeAnalysisValueItem
    {
        public AskTradesCountItem(Chart chart) : base(chart) { }
        protected override double GetValue(VolumeAnalysisItem item) => item.BuyTrades;
        protected override string Format(double value) => value.ToString("N0");
    }

    internal class TotalTradesCountItem : VolumeAnalysisValueItem
    {
        public TotalTradesCountItem(Chart chart) : base(chart) { }
        protected override double GetValue(VolumeAnalysisItem item) => item.Trades;
        protected override string Format(double value) => value.ToString("N0");
    }

    /// <summary>Cumulative delta: the bars' deltas summed from the first loaded bar up to the hovered one.</summary>
    internal class CvdItem : ChartValueItem
    {
        public CvdItem(Chart chart) : base(chart) { }

        protected override double GetValue(InfoWindowData data)
        {
            var history = this.Series?.CashItem?.historicalData;
            int last = this.Series?.GetIndex(data.BarIndex) ?? -1;
            if (history == null || last < 0 || last >= history.Count)
                return double.NaN;
            double sum = 0;
            for (int i = 0; i <= last; i++)
            {
                var item = history[i, SeekOriginHistory.Begin].VolumeAnalysisData?.Total;
                if (item == null)
                    return double.NaN;
                sum += item.BuyVolume - item.SellVolume;
            }
            return sum;
        }

        protected override string Format(double value) => this.FormatQuantity(value);
    }

    /// <summary>On-balance volume: from the first loaded bar, a bar's volume is added when it closes above the previous
    /// close and taken off when it closes below.</summary>
    internal class ObvItem : ChartValueItem
    {
        public ObvItem(Chart chart) : base(chart) { }

        protected override double GetValue(InfoWindowData data)
        {
            var history = this.Series?.CashItem?.historicalData;
            int last = this.Series?.GetIndex(data.BarIndex) ?? -1;
            if (history == null || last < 0 || last >= history.Count)
                return double.NaN;
            double obv = 0;
            for (int i = 1; i <= last; i++)
            {
                var bar = history[i, SeekOriginHistory.Begin];
                double close = bar[PriceType.Close], prevClose = history[i - 1, SeekOriginHistory.Begin][PriceType.Close];
                if (close > prevClose)
                    obv += bar[PriceType.Volume];
                else if (close < prevClose)
                    obv -= bar[PriceType.Volume];
            }
            return obv;
        }

        protected override string Format(double value) => this.FormatQuantity(value);
    }

    internal class OpenInterestItem : ChartValueItem
    {
        public OpenInterestItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.GetBar(data.BarIndex)?[PriceType.OpenInterest] ?? double.NaN;
        protected override string Format(double value) => this.FormatQuantity(value);
    }

    /// <summary>The bar's average bid (quote history bars).</summary>
    internal class AvgBidPriceItem : ChartValueItem
    {
        public AvgBidPriceItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.GetBar(data.BarIndex)?[PriceType.Bid] is double v && v > 0 ? v : double.NaN;
    }

    /// <summary>The bar's average ask (quote history bars).</summary>
    internal class AvgAskPriceItem : ChartValueItem
    {
        public AvgAskPriceItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.GetBar(data.BarIndex)?[PriceType.Ask] is double v && v > 0 ? v : double.NaN;
    }

    internal class DailyChangeItem : ChartValueItem
    {
        public DailyChangeItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.Symbol?.Change ?? double.NaN;
    }

    internal class DailyChangePercentItem : ChartValueItem
    {
        public DailyChangePercentItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.Symbol?.ChangePercentage ?? double.NaN;
        protected override string Format(double value) => value.ToString("F2") + " %";
    }

    internal class SpreadItem : ChartValueItem
    {
        public SpreadItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.Symbol?.Spread ?? double.NaN;
        protected override string Format(double value) => value.ToString("0.##");
    }

    internal class DayHighItem : ChartValueItem
    {
        public DayHighItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.Symbol?.High ?? double.NaN;
    }

    internal class DayLowItem : ChartValueItem
    {
        public DayLowItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.Symbol?.Low ?? double.NaN;
    }

    internal class DayOpenItem : ChartValueItem
    {
        public DayOpenItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.Symbol?.Open ?? double.NaN;
    }

    internal class DayVolumeItem : ChartValueItem
    {
        public DayVolumeItem(Chart chart) : base(chart) { }
        protected override double GetValue(InfoWindowData data) => this.Symbol?.Volume ?? double.NaN;
        protected override string Format(double value) => this.FormatQuantity(value);
    }
}
