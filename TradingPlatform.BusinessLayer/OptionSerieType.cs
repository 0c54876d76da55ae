namespace TradingPlatform.BusinessLayer;

/// <summary>The kind of an option expiration (the chart's event trading takes the latest standard one);
/// a vendor that tells no kind lists standard series.</summary>
public enum OptionSerieType
{
    Standard,
    Binary, // binary option series (046's event trading panel)
}
