using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A price step of an instrument and the money value of one step, valid from LowPrice to HighPrice (the whole price
/// range where none is given).
/// </summary>
// No constructor runs when read (there is no parameterless one): a member at 0 is not written, and must not read back as
// the initializers' infinities or 1.
[ProtoContract(SkipConstructor = true)]
public partial class VariableTick
{
    [ProtoMember(1)]
    public double LowPrice { get; set; } = double.NegativeInfinity;
    [ProtoMember(2)]
    public double HighPrice { get; set; } = double.PositiveInfinity;
    [ProtoMember(3)]
    public double TickSize { get; set; }
    [ProtoMember(4)]
    public double TickCost { get; set; } = 1;

    public VariableTick(double tickSize)
    {
        this.TickSize = tickSize;
    }

    public VariableTick(double tickSize, double tickCost)
    {
        this.TickSize = tickSize;
        this.TickCost = tickCost;
    }

    public VariableTick(double lowPrice, double highPrice, double tickSize, double tickCost = 1)
    {
        this.LowPrice = lowPrice;
        this.HighPrice = highPrice;
        this.TickSize = tickSize;
        this.TickCost = tickCost;
    }

    public override string ToString() => $"[{this.LowPrice}; {this.HighPrice}] {this.TickSize} ({this.TickCost})";
}
