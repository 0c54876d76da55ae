namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of an option.</summary>
public enum OptionType
{
    Call,
    Put,
    // the short names the option analytics panels use
    C = Call,
    P = Put,
}
