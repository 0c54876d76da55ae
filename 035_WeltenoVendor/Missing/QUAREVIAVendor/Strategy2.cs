// Two messages the repository's Strategy2 files name and lack; the vendor places no strategy orders, so nothing
// sets or reads them.
using ProtoBuf;

namespace Strategy2
{
    /// <summary>Describes one leg of a strategy limit order (StrategyLimitOrderParameters.LegDescriptions).</summary>
    [ProtoContract]
    public class LimitOrderLegDescription
    {
        [ProtoMember(1)] public uint NodeIndex { get; set; }
        [ProtoMember(2)] public long ScaledLimitPrice { get; set; }
    }

    /// <summary>Trading parameters of a synthetic strategy (SyntheticStrategyProperties).</summary>
    [ProtoContract]
    public class StrategyTradingParameters
    {
        [ProtoMember(1)] public uint OverfillMode { get; set; }
    }
}
