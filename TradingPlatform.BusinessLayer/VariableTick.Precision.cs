using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

public partial class VariableTick
{
    /// <summary>The number of decimals prices of this step are shown with (null: from the tick size).</summary>
    [ProtoMember(6)]
    public int? Precision { get; set; }

    public VariableTick(double tickSize, double tickCost, int? precision)
        : this(tickSize, tickCost)
    {
        this.Precision = precision;
    }
}
