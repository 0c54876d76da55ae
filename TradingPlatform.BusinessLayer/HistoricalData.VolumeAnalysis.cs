using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.VolumeAnalysis.Storage;

namespace TradingPlatform.BusinessLayer;

public partial class HistoricalData
{
    /// <summary>
    /// Calculates each item's volume analysis from the symbol's trades (its tick history of Last) in the item's time
    /// span: the trades, volumes, buy and sell parts by aggressor and the largest trade, and by price level where asked.
    /// </summary>
    public VolumeAnalysisCalculationProgress CalculateVolumeProfile(VolumeAnalysisCalculationParameters parameters)
    {
        var progress = new VolumeAnalysisCalculationProgress { CalculationParameters = parameters };
        this.VolumeAnalysisCalculationProgress = progress;
        var accumulator = new VolumeAnalysisAccumulator(parameters, this.Symbol);
        var bars = this.ToList().OfType<HistoryItem>().ToList();
        if (bars.Count == 0 || this.Symbol == null)
            return progress;

        progress.Start(token =>
        {
            // Time bars are kept in the volume analysis storage: the bars of a range stored before are read back from
            // it (unless asked to reload), the others are calculated, and the whole range is stored again.
            var storage = this.Aggregation is HistoryAggregationTime ? Core.Instance.VolumeAnalysis.GetStorage(this.Symbol) : null;
            var description = new VolumeAnalysisDescription { SymbolId = this.Symbol.Id, Period = this.Aggregation.GetPeriod, IncludePriceLevels = parameters?.CalculatePriceLevels == true };
            var range = new Interval<DateTime>(bars[0].TimeLeft, bars[^1].TimeLeft);
            var storedRanges = parameters?.ForceReload == true ? null : storage?.GetInfo(description)?.StoredIntervals;
            var stored = storedRanges?.Count > 0
                ? storage.Load(description, range).VolumeAnalysis.Where(d => storedRanges.Any(r => r.Contains(d.TimeLeft))).ToDictionary(d => d.TimeLeft)
                : new Dictionary<DateTime, VolumeAnalysisData>();

            var trades = bars.All(b => stored.ContainsKey(b.TimeLeft)) ? new List<HistoryItemLast>() : this.Symbol.GetHistory(new HistoryRequestParameters
            {
                Aggregation = new HistoryAggregationTick(HistoryType.Last),
                FromTime = bars[0].TimeLeft,
                ToTime = bars[^1].TimeRight > bars[^1].TimeLeft ? bars[^1].TimeRight : this.ToTime,
                ForceReload = parameters?.ForceReload ?? false,
                CancellationToken = token
            }).OfType<HistoryItemLast>().ToList();

            for (int i = 0; i < bars.Count && !token.IsCancellationRequested; i++)
            {
                long end = i + 1 < bars.Count ? bars[i + 1].TicksLeft : long.MaxValue;
                bool calculate = !stored.TryGetValue(bars[i].TimeLeft, out var data);
                data ??= new VolumeAnalysisData
                {
                    TimeLeft = bars[i].TimeLeft,
                    Total = new VolumeAnalysisItem(),
                    PriceLevels = new Dictionary<double, VolumeAnalysisItem>()
                };
                data.PriceLevels ??= new Dictionary<double, VolumeAnalysisItem>();

                foreach (var trade in trades.Where(t => calculate && t.TicksLeft >= bars[i].TicksLeft && t.TicksLeft < end && accumulator.Accepts(t)))
                {
                    var side = accumulator.Side(trade);
                    Add(data.Total, trade, side);
                    if (parameters?.CalculatePriceLevels == true)
                    {
                        var price = accumulator.LevelPrice(trade.Price);
                        if (!data.PriceLevels.TryGetValue(price, out var level))
                            data.PriceLevels[price] = level = new VolumeAnalysisItem();
                        Add(level, trade, side);
                    }
                }

                bars[i].VolumeAnalysisData = data;
                progress.ReportBar(i);
                this.HistoryItemVolumeAnalysisUpdated?.Invoke();
            }

            if (storage != null && !token.IsCancellationRequested && stored.Count < bars.Count)
                storage.Save(new VolumeAnalysisInterval { Description = description, Interval = range, VolumeAnalysis = bars.Select(b => b.VolumeAnalysisData).ToList() });
        });
        return progress;
    }

    internal static void Add(VolumeAnalysisItem item, HistoryItemLast trade, AggressorFlag side)
    {
        item.Trades++;
        item.Volume += trade.Volume;
        item.MaxOneTradeVolume = Math.Max(item.MaxOneTradeVolume, trade.Volume);
        if (side == AggressorFlag.Buy)
        {
            item.BuyTrades++;
            item.BuyVolume += trade.Volume;
        }
        else if (side == AggressorFlag.Sell)
        {
            item.SellTrades++;
            item.SellVolume += trade.Volume;
        }

        var delta = item.BuyVolume - item.SellVolume;
        item.MinDelta = Math.Min(item.MinDelta, delta);
        item.MaxDelta = Math.Max(item.MaxDelta, delta);
    }
}
