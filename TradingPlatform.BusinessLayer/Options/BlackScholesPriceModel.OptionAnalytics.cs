namespace TradingPlatform.BusinessLayer.Options;

public partial class BlackScholesPriceModel
{
    public override PriceModels Type => PriceModels.BlackScholes;

    /// <summary>Implied volatility by bisection of the Black-Scholes-Merton value against the given price.</summary>
    public override double IV(DateTime expirationDate, double strikePrice, OptionType optionType, double price, double underlierPrice,
        OptionPriceType priceType, double interestRate, double dividendRate = 0)
    {
        double t = (expirationDate - Core.Instance.TimeUtils.DateTimeUtcNow).TotalDays / 365;
        if (double.IsNaN(price) || price <= 0 || !(underlierPrice > 0) || !(strikePrice > 0) || t <= 0)
            return double.NaN;
        double Value(double iv)
        {
            double d1 = (Math.Log(underlierPrice / strikePrice) + (interestRate - dividendRate + iv * iv / 2) * t) / (iv * Math.Sqrt(t));
            double d2 = d1 - iv * Math.Sqrt(t);
            double s = underlierPrice * Math.Exp(-dividendRate * t), k = strikePrice * Math.Exp(-interestRate * t);
            return optionType == OptionType.Call ? s * N(d1) - k * N(d2) : k * N(-d2) - s * N(-d1);
        }
        double low = 1e-4, high = 5.0;
        if (price < Value(low) || price > Value(high))
            return double.NaN;
        for (int i = 0; i < 100 && high - low > 1e-7; i++)
        {
            double middle = (low + high) / 2;
            if (Value(middle) < price)
                low = middle;
            else
                high = middle;
        }
        return (low + high) / 2;
    }
}
