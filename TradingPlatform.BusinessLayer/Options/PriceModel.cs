namespace TradingPlatform.BusinessLayer.Options;

/// <summary>
/// An option pricing model: implied volatility from an option's price and the Greeks at a volatility, for an option
/// symbol with its underlier, strike and expiration. Rates are annual fractions (0.05 = 5 %).
/// </summary>
public abstract partial class PriceModel
{
    /// <summary>The default model (Black-Scholes-Merton).</summary>
    public static PriceModel CreateModel() => new BlackScholesPriceModel();

    /// <summary>True where the symbol is an option with an underlier price, a strike, time left and a price of that type.</summary>
    public abstract bool IsCalculationAllowed(Symbol symbol, OptionPriceType priceType);

    public abstract double IV(Symbol symbol, OptionPriceType priceType, double interestRate, double dividendRate);

    public abstract double Delta(Symbol symbol, double iv, double interestRate, double dividendRate);

    public abstract double Gamma(Symbol symbol, double iv, double interestRate, double dividendRate);

    /// <summary>Change of the option's value per calendar day.</summary>
    public abstract double Theta(Symbol symbol, double iv, double interestRate, double dividendRate);

    /// <summary>Change of the option's value per volatility point (0.01).</summary>
    public abstract double Vega(Symbol symbol, double iv, double interestRate, double dividendRate);

    /// <summary>Change of the option's value per interest-rate point (0.01).</summary>
    public abstract double Rho(Symbol symbol, double iv, double interestRate, double dividendRate);
}
