namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>An option's implied volatility (a fraction) as its connection sends it in day bars; NaN until sent.</summary>
    public double IV { get; private set; } = double.NaN;

    /// <summary>An option's Greeks as its connection sends them in day bars; NaN until sent.</summary>
    public double Delta { get; private set; } = double.NaN;
    public double Gamma { get; private set; } = double.NaN;
    public double Theta { get; private set; } = double.NaN;
    public double Vega { get; private set; } = double.NaN;
    public double Rho { get; private set; } = double.NaN;
}
