using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>One result figure of a strategy run: its name and its value as text.</summary>
[ProtoContract]
public partial class StrategyMetric
{
    [ProtoMember(1)]
    public string Name { get; set; }

    [ProtoMember(2)]
    public string FormattedValue { get; set; }

    public override string ToString() => $"{this.Name}: {this.FormattedValue}";
}
