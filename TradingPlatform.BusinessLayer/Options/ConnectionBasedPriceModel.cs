namespace TradingPlatform.BusinessLayer.Options;

/// <summary>
/// "Connection based" pricing: volatility and Greeks as the symbol's connection supplies them (in its day bars, kept on
/// the symbol); an option whose connection sent no volatility is not calculated.
/// </summary>
public class ConnectionBasedPriceModel : PriceModel
{
    public override PriceModels Type => PriceModels.ConnectionBased;

    public override bool IsCalculationAllowed(Symbol symbol, OptionPriceType priceType) => symbol != null && symbol.SymbolType == SymbolType.Option && !double.IsNaN(symbol.IV);

    public override double IV(Symbol symbol, OptionPriceType priceType, double interestRate, double dividendRate) => symbol?.IV ?? double.NaN;

    public override double Delta(Symbol symbol, double iv, double interestRate, double dividendRate) => symbol?.Delta ?? double.NaN;

    public override double Gamma(Symbol symbol, double iv, double interestRate, double dividendRate) => symbol?.Gamma ?? double.NaN;

    public override double Theta(Symbol symbol, double iv, double interestRate, double dividendRate) => symbol?.Theta ?? double.NaN;

    public override double Vega(Symbol symbol, double iv, double interestRate, double dividendRate) => symbol?.Vega ?? double.NaN;

    public override double Rho(Symbol symbol, double iv, double interestRate, double dividendRate) => symbol?.Rho ?? double.NaN;
}
