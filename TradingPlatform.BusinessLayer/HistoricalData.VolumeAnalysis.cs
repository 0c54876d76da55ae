namespace TradingPlatform.BusinessLayer;

public partial class HistoricalData
{
    /// <summary>
    /// Calculates each item's volume analysis from the symbol's trades (its tick history of Last) in the item's time
    /// span: the trades, volumes, buy and sell parts by aggressor and the largest trade, and by price level where asked.
    /// </summary>
    public VolumeAnalysisCalculationProgress CalculateVolumeProfile(VolumeAnalysisCalculationParameters parameters)
    {
        var progress = new VolumeAnalysisCalculationProgress();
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

                foreach (var trade in trades.Where(t => t.TicksLeft >= bars[i].TicksLeft && t.TicksLeft < end))
                {
                    Add(data.Total, trade);
                    if (parameters?.CalculatePriceLevels == true)
                    {
                        if (!data.PriceLevels.TryGetValue(trade.Price, out var level))
                            data.PriceLevels[trade.Price] = level = new VolumeAnalysisItem();
                        Add(level, trade);
                    }
                }

                bars[i].VolumeAnalysisData = data;
            }
        });
        return progress;
    }

    private static void Add(VolumeAnalysisItem item, HistoryItemLast trade)
    {
        item.Trades++;
        item.Volume += trade.Volume;
        item.MaxOneTradeVolume = Math.Max(item.MaxOneTradeVolume, trade.Volume);
        if (trade.AggressorFlag == AggressorFlag.Buy)
        {
            item.BuyTrades++;
            item.BuyVolume += trade.Volume;
        }
        else if (trade.AggressorFlag == AggressorFlag.Sell)
        {
            item.SellTrades++;
            item.SellVolume += trade.Volume;
        }

        var delta = item.BuyVolume - item.SellVolume;
        item.MinDelta = Math.Min(item.MinDelta, delta);
        item.MaxDelta = Math.Max(item.MaxDelta, delta);
    }
}
