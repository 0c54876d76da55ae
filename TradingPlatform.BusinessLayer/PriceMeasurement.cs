namespace TradingPlatform.BusinessLayer;

/// <summary>How a bracket's price is given: as a price, or as an offset in ticks from the order's price.</summary>
public enum PriceMeasurement
{
    Absolute,
    Offset,
    Price = Absolute, // 046's order entry: a bracket given as a price
    Relative = Offset,
    // the copy-trading panel (lct): a bracket given as an amount of the account currency
    CurrencyValue = 2,
}
