namespace TradingPlatform.BusinessLayer;

/// <summary>Whether the user allows trading in the platform (locked: no order is sent from the panels).</summary>
public enum TradingStatus
{
    Allowed,
    Locked,

    Normal = Allowed,
    Avaliable = Allowed,
    Demo = 2,
    /// <summary>Trading switched off entirely: panels send nothing and show no message.</summary>
    StrictlyDisabled = 3,
    // the orders/positions panels' names: read-only or disabled is locked, online is allowed
    Read = Locked,
    TradingDisabled = Locked,
    Offline = Locked,
    Online = Allowed,
    Connected = Allowed, // the chart's name
}

public sealed partial class Core
{
    private TradingStatus tradingStatus;

    /// <summary>Whether trading is allowed or locked by the user.</summary>
    public TradingStatus TradingStatus
    {
        get => this.tradingStatus;
        set
        {
            if (this.tradingStatus == value)
                return;
            this.tradingStatus = value;
            this.TradingStatusChanged?.Invoke(value);
        }
    }

    public event Action<TradingStatus> TradingStatusChanged;
}
