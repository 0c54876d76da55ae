namespace TradingPlatform.BusinessLayer;

/// <summary>A price level of a volume analysis that got new trades.</summary>
public class VolumeAnalysisDataEventArgs : EventArgs
{
    public double Price { get; }
    public VolumeAnalysisItem Item { get; }

    public VolumeAnalysisDataEventArgs(double price, VolumeAnalysisItem item)
    {
        this.Price = price;
        this.Item = item;
    }
}
