namespace TradingPlatform.BusinessLayer;

public partial class VolumeAnalysisData
{
    /// <summary>A price level got new trades (raised while a calculation fills the data).</summary>
    public event EventHandler<VolumeAnalysisDataEventArgs> ItemUpdated;

    internal void OnItemUpdated(double price, VolumeAnalysisItem item) => this.ItemUpdated?.Invoke(this, new VolumeAnalysisDataEventArgs(price, item));
}
