namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>Calls on a vendor's calculator that may not have been created yet (before Connect): they do nothing.</summary>
public static class AggressorFlagCalculatorExtensions
{
    public static AggressorFlag CalculateAggressorFlag(this AggressorFlagCalculator calculator, Last last)
        => calculator?.CalculateAggressorFlag(last) ?? AggressorFlag.NotSet;

    public static void CollectBidAsk(this AggressorFlagCalculator calculator, Quote quote)
        => calculator?.CollectBidAsk(quote);
}
