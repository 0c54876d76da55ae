namespace TradingPlatform.BusinessLayer;

/// <summary>An option's exercise style.</summary>
public enum OptionCodingStyle
{
    Unspecified,
    American,
    European,
}
