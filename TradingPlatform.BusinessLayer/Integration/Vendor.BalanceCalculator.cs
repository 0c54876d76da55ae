namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The vendor makes the balance calculators of its order types (046's order entry asks an order type's factory).</summary>
public abstract partial class Vendor : IBalanceCalculatorFactory
{
    /// <summary>A calculator for the symbol and account; none by default.</summary>
    protected virtual IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => null;

    IBalanceCalculator IBalanceCalculatorFactory.CreateBalanceCalculator(Symbol symbol, Account account) => this.CreateBalanceCalculator(symbol, account);
}
