namespace TradingPlatform.BusinessLayer.Options;

/// <summary>
/// "Connection based" pricing: volatility and Greeks as the symbol's connection supplies them. The connections here send
/// none (a symbol message has no volatility or Greeks), so nothing is calculated: every value is NaN.
/// </summary>
public class ConnectionBasedPriceModel : PriceModel
{
    public override PriceModels Type => PriceModels.ConnectionBased;

    public override bool IsCalculationAllowed(Symbol symbol, OptionPriceType priceType) => false;

    public override double IV(Symbol symbol, OptionPriceType priceType, double interestRate, double dividendRate) => double.NaN;

    public override double Delta(Symbol symbol, double iv, double interestRate, double dividendRate) => double.NaN;

    public override double Gamma(Symbol symbol, double iv, double interestRate, double dividendRate) => double.NaN;

    public override double Theta(Symbol symbol, double iv, double interestRate, double dividendRate) => double.NaN;

    public override double Vega(Symbol symbol, double iv, double interestRate, double dividendRate) => double.NaN;

    public override double Rho(Symbol symbol, double iv, double interestRate, double dividendRate) => double.NaN;
}
