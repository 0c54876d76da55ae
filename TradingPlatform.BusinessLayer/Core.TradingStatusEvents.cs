namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>The name the panels subscribe under; the same event as <see cref="TradingStatusChanged"/>.</summary>
    public event Action<TradingStatus> OnTradingStatusChanged
    {
        add => this.TradingStatusChanged += value;
        remove => this.TradingStatusChanged -= value;
    }
}
