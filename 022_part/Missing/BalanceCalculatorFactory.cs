namespace 낙;

using TradingPlatform.BusinessLayer;

/// <summary>Makes the balance calculator of a symbol and account.</summary>
internal delegate IBalanceCalculator BalanceCalculatorFactory(Symbol symbol, Account account);
