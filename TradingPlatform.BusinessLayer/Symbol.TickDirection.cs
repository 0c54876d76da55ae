namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>The tick direction of a price against the previous one: up, down, or (unchanged or either unknown) the previous direction.</summary>
    public static TickDirection DetermineTickDirection(double previousPrice, double price, TickDirection previousDirection)
    {
        if (double.IsNaN(previousPrice) || double.IsNaN(price) || price == previousPrice)
            return previousDirection;
        return price > previousPrice ? TickDirection.Up : TickDirection.Down;
    }
}
