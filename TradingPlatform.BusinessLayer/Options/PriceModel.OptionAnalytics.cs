namespace TradingPlatform.BusinessLayer.Options;

public abstract partial class PriceModel
{
    /// <summary>The model of the given kind.</summary>
    public static PriceModel CreateModel(PriceModels type) => type switch
    {
        PriceModels.ConnectionBased => new ConnectionBasedPriceModel(),
        _ => new BlackScholesPriceModel(),
    };

    /// <summary>The kind of this model.</summary>
    public virtual PriceModels Type => PriceModels.BlackScholes;

    /// <summary>Implied volatility from the option's price of the given type, without dividends.</summary>
    public double IV(Symbol symbol, OptionPriceType priceType, double interestRate) => this.IV(symbol, priceType, interestRate, 0);

    /// <summary>
    /// Implied volatility of an option given by its terms and a price (e.g. the open price of a paper position) against
    /// the underlier's price; NaN where the model can't find one.
    /// </summary>
    public virtual double IV(DateTime expirationDate, double strikePrice, OptionType optionType, double price, double underlierPrice,
        OptionPriceType priceType, double interestRate, double dividendRate = 0) => double.NaN;
}
