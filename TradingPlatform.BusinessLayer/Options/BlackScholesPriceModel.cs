namespace TradingPlatform.BusinessLayer.Options;

/// <summary>Black-Scholes-Merton for European options (continuous dividend yield), time in years of 365 days.</summary>
public partial class BlackScholesPriceModel : PriceModel
{
    public override bool IsCalculationAllowed(Symbol symbol, OptionPriceType priceType)
        => symbol != null && symbol.SymbolType == SymbolType.Option && Underlying(symbol) > 0 && symbol.StrikePrice > 0
           && Years(symbol) > 0 && (priceType == OptionPriceType.IV || OptionPrice(symbol, priceType) > 0);

    public override double IV(Symbol symbol, OptionPriceType priceType, double interestRate, double dividendRate)
    {
        double price = OptionPrice(symbol, priceType);
        double low = 1e-4, high = 5.0;
        if (double.IsNaN(price) || price < Value(symbol, low, interestRate, dividendRate) || price > Value(symbol, high, interestRate, dividendRate))
            return double.NaN;
        for (int i = 0; i < 100 && high - low > 1e-7; i++)
        {
            double middle = (low + high) / 2;
            if (Value(symbol, middle, interestRate, dividendRate) < price)
                low = middle;
            else
                high = middle;
        }
        return (low + high) / 2;
    }

    public override double Delta(Symbol symbol, double iv, double r, double q)
    {
        var (d1, _, t) = D(symbol, iv, r, q);
        double growth = Math.Exp(-q * t);
        return symbol.OptionType == OptionType.Call ? growth * N(d1) : growth * (N(d1) - 1);
    }

    public override double Gamma(Symbol symbol, double iv, double r, double q)
    {
        var (d1, _, t) = D(symbol, iv, r, q);
        return Math.Exp(-q * t) * Pdf(d1) / (Underlying(symbol) * iv * Math.Sqrt(t));
    }

    public override double Theta(Symbol symbol, double iv, double r, double q)
    {
        var (d1, d2, t) = D(symbol, iv, r, q);
        double s = Underlying(symbol), k = symbol.StrikePrice;
        double decay = -s * Math.Exp(-q * t) * Pdf(d1) * iv / (2 * Math.Sqrt(t));
        double theta = symbol.OptionType == OptionType.Call
            ? decay - r * k * Math.Exp(-r * t) * N(d2) + q * s * Math.Exp(-q * t) * N(d1)
            : decay + r * k * Math.Exp(-r * t) * N(-d2) - q * s * Math.Exp(-q * t) * N(-d1);
        return theta / 365;
    }

    public override double Vega(Symbol symbol, double iv, double r, double q)
    {
        var (d1, _, t) = D(symbol, iv, r, q);
        return Underlying(symbol) * Math.Exp(-q * t) * Pdf(d1) * Math.Sqrt(t) / 100;
    }

    public override double Rho(Symbol symbol, double iv, double r, double q)
    {
        var (_, d2, t) = D(symbol, iv, r, q);
        double discounted = symbol.StrikePrice * t * Math.Exp(-r * t);
        return (symbol.OptionType == OptionType.Call ? discounted * N(d2) : -discounted * N(-d2)) / 100;
    }

    private static double Value(Symbol symbol, double iv, double r, double q)
    {
        var (d1, d2, t) = D(symbol, iv, r, q);
        double s = Underlying(symbol) * Math.Exp(-q * t), k = symbol.StrikePrice * Math.Exp(-r * t);
        return symbol.OptionType == OptionType.Call ? s * N(d1) - k * N(d2) : k * N(-d2) - s * N(-d1);
    }

    private static (double d1, double d2, double t) D(Symbol symbol, double iv, double r, double q)
    {
        double t = Years(symbol);
        double d1 = (Math.Log(Underlying(symbol) / symbol.StrikePrice) + (r - q + iv * iv / 2) * t) / (iv * Math.Sqrt(t));
        return (d1, d1 - iv * Math.Sqrt(t), t);
    }

    private static double Years(Symbol symbol) => (symbol.ExpirationDate - Core.Instance.TimeUtils.DateTimeUtcNow).TotalDays / 365;

    /// <summary>The underlier's last price, else the middle of its quote.</summary>
    private static double Underlying(Symbol symbol)
    {
        var underlier = symbol.Underlier;
        if (underlier == null)
            return double.NaN;
        return !double.IsNaN(underlier.Last) ? underlier.Last : (underlier.Bid + underlier.Ask) / 2;
    }

    private static double OptionPrice(Symbol symbol, OptionPriceType priceType) => priceType switch
    {
        OptionPriceType.Bid => symbol.Bid,
        OptionPriceType.Ask => symbol.Ask,
        OptionPriceType.Last => symbol.Last,
        OptionPriceType.MiddlePrice => (symbol.Bid + symbol.Ask) / 2,
        _ => double.NaN
    };

    private static double Pdf(double x) => Math.Exp(-x * x / 2) / Math.Sqrt(2 * Math.PI);

    /// <summary>The standard normal distribution function (accurate to about 1e-7).</summary>
    private static double N(double x)
    {
        // Abramowitz and Stegun 26.2.17.
        double k = 1 / (1 + 0.2316419 * Math.Abs(x));
        double tail = Pdf(x) * k * (0.319381530 + k * (-0.356563782 + k * (1.781477937 + k * (-1.821255978 + k * 1.330274429))));
        return x >= 0 ? 1 - tail : tail;
    }
}
