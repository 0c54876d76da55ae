namespace TradingPlatform.BusinessLayer;

/// <summary>What a trade did to the position: opened (added to) it or closed (reduced) it.</summary>
public enum PositionImpactType
{
    Open,
    Close,
    Regular,
    CloseByNew,
    /// <summary>A swap charged on a position held over a clearing.</summary>
    Swap,
    OpenPosition = Open,
    ClosePosition = Close,
    /// <summary>The close of a whole position at a given price (what closing it now would cost).</summary>
    CloseTill = Close,
    // names 035's QUAREVIA vendor uses
    OpeningInstruction = Open,
    ClosingInstruction = Close,
    Unknown = 100,
    Possible = 101,
    // 035's Welteno vendor: the trade neither opens nor closes
    None = Unknown,
}
