namespace TradingPlatform.BusinessLayer.Utils;

public sealed partial class CrossRateCache : IDisposable
{
    /// <summary>Forgets every price.</summary>
    public void Dispose() => this.prices.Clear();
}
