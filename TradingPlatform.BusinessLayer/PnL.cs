using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>Profit and loss: gross, fee and net.</summary>
[ProtoContract]
public partial class PnL
{
    [ProtoMember(1)]
    public PnLItem GrossPnL { get; set; }
    [ProtoMember(2)]
    public PnLItem Fee { get; set; }
    [ProtoMember(3)]
    public PnLItem NetPnL { get; set; }
}
