using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>A time-in-trade alert: it fires when a position of the symbol (of the chosen P/L direction) has been open
/// TimeInSeconds, counted from the position's start or from the alert's activation, whichever is later.</summary>
public partial class TimeInTradeItem : ITriggerItem
{
    private bool isChecked;

    public Symbol Symbol { get; set; }

    public int TimeInSeconds { get; set; }

    public TimeInTradePlDirection PLDirection { get; set; }

    /// <summary>When the alert was last switched on (UTC).</summary>
    public DateTime ActivatedTime { get; set; }

    public bool IsChecked
    {
        get => this.isChecked;
        set
        {
            if (value && !this.isChecked)
                this.ActivatedTime = Core.Instance.TimeUtils.DateTimeUtcNow;
            this.isChecked = value;
        }
    }
}
