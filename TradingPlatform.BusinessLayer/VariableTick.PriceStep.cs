using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

public partial class VariableTick
{
    /// <summary>An optional price step of the row; null when the caller gives none (the forms 051 calls).</summary>
    [ProtoMember(7)]
    public double? PriceStep { get; set; }

    /// <summary>A row between two prices with its low-price rule, tick size, cost and optional price step.</summary>
    public VariableTick(double lowPrice, double highPrice, bool includeLowPrice, double tickSize, double tickCost, double? priceStep)
        : this(lowPrice, highPrice, includeLowPrice, tickSize, tickCost)
    {
        this.PriceStep = priceStep;
    }

    /// <summary>One tick size and cost for all prices, with an optional price step.</summary>
    public VariableTick(double tickSize, double tickCost, double? priceStep)
        : this(tickSize, tickCost)
    {
        this.PriceStep = priceStep;
    }
}
