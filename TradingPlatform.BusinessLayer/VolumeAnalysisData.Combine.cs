namespace TradingPlatform.BusinessLayer
{
    public partial class VolumeAnalysisData
    {
        /// <summary>
        /// Adds another bar's figures to these (a TPO profile's sum of its bars): the totals, and each price level into
        /// the level of the same price (a level this data lacks is added as a copy).
        /// </summary>
        public void Combine(VolumeAnalysisData other)
        {
            if (other == null)
                return;
            if (other.Total != null)
            {
                if (this.Total == null)
                    this.Total = Copy(other.Total);
                else
                    this.Total.Combine(other.Total);
            }
            if (other.PriceLevels == null)
                return;
            this.PriceLevels ??= new Dictionary<double, VolumeAnalysisItem>();
            foreach (var level in other.PriceLevels)
            {
                if (level.Value == null)
                    continue;
                if (this.PriceLevels.TryGetValue(level.Key, out var own) && own != null)
                    own.Combine(level.Value);
                else
                    this.PriceLevels[level.Key] = Copy(level.Value);
            }
        }

        private static VolumeAnalysisItem Copy(VolumeAnalysisItem item) => new()
        {
            Trades = item.Trades,
            BuyTrades = item.BuyTrades,
            SellTrades = item.SellTrades,
            Volume = item.Volume,
            BuyVolume = item.BuyVolume,
            SellVolume = item.SellVolume,
            MaxOneTradeVolume = item.MaxOneTradeVolume,
            MinDelta = item.MinDelta,
            MaxDelta = item.MaxDelta,
        };
    }
}
