namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageTrade
{
    /// <summary>The trade's profit or loss after fees.</summary>
    public PnLItem NetPnl { get; set; }

    /// <summary>Whether the trade opened or closed position.</summary>
    public PositionImpactType PositionImpactType { get; set; }
}
