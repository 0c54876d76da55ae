namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>The symbol's tick sizes by price range, as its vendor gave them (null where it gave one tick size).</summary>
    public IList<VariableTick> VariableTickList { get; internal set; }

    /// <summary>The tick of the range that holds the price (the symbol's one tick size where it has no ranges); null where no range holds it.</summary>
    public VariableTick FindVariableTick(double price)
    {
        if (this.VariableTickList == null || this.VariableTickList.Count == 0)
            return new VariableTick(this.TickSize);
        return this.VariableTickList.FirstOrDefault(t => t.LowPrice <= price && price <= t.HighPrice);
    }
}
