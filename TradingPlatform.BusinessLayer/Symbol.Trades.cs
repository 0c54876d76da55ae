namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>
    /// The money value of one price tick for one unit at the price: the tick cost of the price's range where the
    /// symbol is quoted by tick cost, else the tick size times the lot size.
    /// </summary>
    public double GetTickCost(double price)
    {
        var tick = this.FindVariableTick(price);
        if (this.QuotingType == SymbolQuotingType.TickCost && tick != null)
            return tick.TickCost;
        return this.CalculateAmount(tick?.TickSize ?? this.TickSize, 1);
    }
}
