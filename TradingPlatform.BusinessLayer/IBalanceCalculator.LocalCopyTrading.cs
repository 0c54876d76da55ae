namespace TradingPlatform.BusinessLayer;

public partial interface IBalanceCalculator
{
    /// <summary>The price the quantity is calculated at (the copy-trading panel sets a request's fill price); a
    /// calculator that prices by the market ignores it.</summary>
    double CurrentFillPrice
    {
        get => double.NaN;
        set { }
    }
}
