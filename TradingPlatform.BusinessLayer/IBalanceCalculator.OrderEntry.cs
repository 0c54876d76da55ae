namespace TradingPlatform.BusinessLayer;

/// <summary>
/// What the order entry asks of a balance calculator (046): the setting whose value defines the quantity, the form's
/// settings and request to work on, and the form's changes and timer. A calculator that keeps no state of these answers
/// the defaults here.
/// </summary>
public partial interface IBalanceCalculator
{
    /// <summary>The name of the setting the quantity is derived from (e.g. a balance percent); null: the quantity itself.</summary>
    string QuantityDefiningSettingName
    {
        get => null;
        set { }
    }

    /// <summary>Takes the form's settings and request to calculate on.</summary>
    void Populate(SettingItem[] settings, OrderRequestParameters parameters) { }

    /// <summary>A setting of the form changed (its name) and the request it now makes.</summary>
    void OnOrderSettingChanged(string settingName, OrderRequestParameters parameters) { }

    /// <summary>The form's timer: refreshes figures that follow the market.</summary>
    void OnTimerTick() { }
}

public partial interface IBalanceCalculatorFactory
{
    /// <summary>A calculator for the symbol and account (none where the factory makes none for them).</summary>
    IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) => null;
}

public static class BalanceCalculatorFactoryExtensions
{
    /// <summary>The order entry's call form of CreateBalanceCalculator.</summary>
    public static IBalanceCalculator Invoke(this IBalanceCalculatorFactory factory, Symbol symbol, Account account)
        => factory?.CreateBalanceCalculator(symbol, account);
}
