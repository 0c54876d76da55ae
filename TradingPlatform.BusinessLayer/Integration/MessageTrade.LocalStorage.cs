using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageTrade
{
    /// <summary>The trade's profit or loss after fees.</summary>
    [ProtoMember(14)]
    public PnLItem NetPnl { get; set; }

    /// <summary>Whether the trade opened or closed position.</summary>
    [ProtoMember(15)]
    public PositionImpactType PositionImpactType { get; set; }
}
