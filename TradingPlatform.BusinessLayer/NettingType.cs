namespace TradingPlatform.BusinessLayer;

/// <summary>How fills of one symbol make positions: one net position, one per side or order, or the account's rule (Default).</summary>
public enum NettingType
{
    Default,
    OnePosition,
    MultiPosition,
    OmniMulti,
}
