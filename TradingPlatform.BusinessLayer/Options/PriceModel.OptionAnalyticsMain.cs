namespace TradingPlatform.BusinessLayer.Options;

// the option analytics panel's analyzer prices an option by its terms against a given underlier price and
// volatility, with the time to expiry shortened by a what-if shift in days.
public abstract partial class PriceModel
{
    public virtual double TheorPrice(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift) => double.NaN;
    public virtual double Delta(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift) => double.NaN;
    public virtual double Gamma(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift) => double.NaN;
    public virtual double Theta(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift) => double.NaN;
    public virtual double Vega(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift) => double.NaN;
    public virtual double Rho(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift) => double.NaN;
}

public partial class BlackScholesPriceModel
{
    private static (double d1, double d2, double t) D(DateTime expirationDate, double k, double s, double iv, double r, double daysShift)
    {
        double t = ((expirationDate - Core.Instance.TimeUtils.DateTimeUtcNow).TotalDays - daysShift) / 365;
        double d1 = (Math.Log(s / k) + (r + iv * iv / 2) * t) / (iv * Math.Sqrt(t));
        return (d1, d1 - iv * Math.Sqrt(t), t);
    }

    public override double TheorPrice(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift)
    {
        var (d1, d2, t) = D(expirationDate, strikePrice, underlierPrice, iv, interestRate, daysShift);
        double k = strikePrice * Math.Exp(-interestRate * t);
        return optionType == OptionType.Call ? underlierPrice * N(d1) - k * N(d2) : k * N(-d2) - underlierPrice * N(-d1);
    }

    public override double Delta(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift)
    {
        var (d1, _, _) = D(expirationDate, strikePrice, underlierPrice, iv, interestRate, daysShift);
        return optionType == OptionType.Call ? N(d1) : N(d1) - 1;
    }

    public override double Gamma(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift)
    {
        var (d1, _, t) = D(expirationDate, strikePrice, underlierPrice, iv, interestRate, daysShift);
        return Pdf(d1) / (underlierPrice * iv * Math.Sqrt(t));
    }

    public override double Theta(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift)
    {
        var (d1, d2, t) = D(expirationDate, strikePrice, underlierPrice, iv, interestRate, daysShift);
        double decay = -underlierPrice * Pdf(d1) * iv / (2 * Math.Sqrt(t));
        double theta = optionType == OptionType.Call
            ? decay - interestRate * strikePrice * Math.Exp(-interestRate * t) * N(d2)
            : decay + interestRate * strikePrice * Math.Exp(-interestRate * t) * N(-d2);
        return theta / 365;
    }

    public override double Vega(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift)
    {
        var (d1, _, t) = D(expirationDate, strikePrice, underlierPrice, iv, interestRate, daysShift);
        return underlierPrice * Pdf(d1) * Math.Sqrt(t) / 100;
    }

    public override double Rho(DateTime expirationDate, double strikePrice, OptionType optionType, double underlierPrice, double iv, double interestRate, double daysShift)
    {
        var (_, d2, t) = D(expirationDate, strikePrice, underlierPrice, iv, interestRate, daysShift);
        double discounted = strikePrice * t * Math.Exp(-interestRate * t);
        return (optionType == OptionType.Call ? discounted * N(d2) : -discounted * N(-d2)) / 100;
    }
}
