namespace TradingPlatform.BusinessLayer;

/// <summary>How fills of one symbol make positions: one net position, one per side or order, or the account's rule (Default).</summary>
public enum NettingType
{
    Default,
    OnePosition,
    MultiPosition,
    OmniMulti,
    Position = OnePosition,
    OneWay = OnePosition,
    Hedge = MultiPosition,
    /// <summary>The positions are not netted by a rule of the exchange (the user chooses).</summary>
    Manual = 100,
    Hedging = MultiPosition,
}
