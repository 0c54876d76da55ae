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
            var trades = this.Symbol.GetHistory(new HistoryRequestParameters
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
                var data = new VolumeAnalysisData
                {
                    TimeLeft = bars[i].TimeLeft,
                    Total = new VolumeAnalysisItem(),
                    PriceLevels = new Dictionary<double, VolumeAnalysisItem>()
                };

                foreach (var trade in trades.Where(t => t.TicksLeft >= bars[i].TicksLeft && t.TicksLeft < end && accumulator.Accepts(t)))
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
