namespace TradingPlatform.BusinessLayer;

/// <summary>Makes the calculators of margin and balance figures of an order type (the order entry forms show them).</summary>
public partial interface IBalanceCalculatorFactory
{
}
