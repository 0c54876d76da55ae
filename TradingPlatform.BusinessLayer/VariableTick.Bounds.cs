using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

public partial class VariableTick
{
    /// <summary>Whether the low price itself belongs to the range.</summary>
    [ProtoMember(5)]
    public bool IncludeLowPrice { get; set; }

    public VariableTick(double lowPrice, double highPrice, bool includeLowPrice, double tickSize, double tickCost)
        : this(lowPrice, highPrice, tickSize, tickCost)
    {
        this.IncludeLowPrice = includeLowPrice;
    }
}
