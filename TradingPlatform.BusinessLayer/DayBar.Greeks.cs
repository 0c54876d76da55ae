namespace TradingPlatform.BusinessLayer;

public partial class DayBar
{
    // An option's implied volatility and greeks, as its vendor computes them (NaN where not sent).
    public double IV { get; set; } = double.NaN;
    public double Delta { get; set; } = double.NaN;
    public double Vega { get; set; } = double.NaN;
    public double Gamma { get; set; } = double.NaN;
    public double Theta { get; set; } = double.NaN;
    public double Rho { get; set; } = double.NaN;
}
