namespace TradingPlatform.BusinessLayer
{
    public partial class VolumeAnalysisItem
    {
        /// <summary>Buy trades less sell trades (the chart ruler's delta-trades metrics).</summary>
        public double DeltaTrades => this.BuyTrades - this.SellTrades;
    }
}
