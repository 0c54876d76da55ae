namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of an option.</summary>
public enum OptionType
{
    Call,
    Put,
}
