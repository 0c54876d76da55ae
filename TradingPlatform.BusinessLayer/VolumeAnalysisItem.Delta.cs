namespace TradingPlatform.BusinessLayer
{
    // The chart files' delta of an item.
    public partial class VolumeAnalysisItem
    {
        /// <summary>Buy minus sell volume.</summary>
        public double Delta => this.BuyVolume - this.SellVolume;
    }
}
