namespace TradingPlatform.BusinessLayer;

/// <summary>How fills of one symbol make positions: one net position, one per side or order, or the account's rule (Default).</summary>
public enum NettingType
{
    Default,
    OmniMulti,
    MultiPosition,
    // 3, the number the parts' compiled code gave one-position netting (022's close workers, 007's P/L column, 046's break-even check)
    OnePosition,
    Position = OnePosition,
    OneWay = OnePosition,
    OneWayMode = OnePosition,
    Hedge = MultiPosition,
    /// <summary>The positions are not netted by a rule of the exchange (the user chooses).</summary>
    Manual = 100,
    Hedging = MultiPosition,
    Gross = MultiPosition,
    /// <summary>One net position per symbol (the vendors' name).</summary>
    Netting = OnePosition,
    /// <summary>One net position per symbol (035's Oanda and miriNex name).</summary>
    Net = OnePosition,
    /// <summary>Positions kept per order, closed in the order they were opened (first in, first out).</summary>
    FIFO = 101,
    /// <summary>Hedging and netting by the account's own rule per order.</summary>
    Hybrid = 102,
    Multiple = MultiPosition,
    OTC = 103,
    HedgingSymmetric = 110,
    /// <summary>One position per instrument on the account, positions of several instruments side by side (011's MelviRio).</summary>
    HedgingForSingleInstrument = 111,
    Undefined = Default,
    /// <summary>No netting rule given (the details panels' name).</summary>
    None = Default,
    // the netting modes 007's simulation controls offer for a replayed symbol
    Position_Immediate = 130,
    Account_Immediate = 131,
    Account = 132,
    No = 133,
    // the copy-trading panel's names (lct): one net position, an opposite order reduces it
    NetOpposite = OnePosition,
    NetOppositeTarget = OnePosition,
    // the chart's break-even command's name
    PartialNetting = 140,
    // the scalper position info: netting off, long and short legs side by side
    Off = MultiPosition,
    // 023's WOO X trading vendor: one-way mode nets per symbol, hedge mode keeps a position per side
    OnePositionPerSymbol = OnePosition,
    OnePositionPerSide = MultiPosition,
    // 022's futures position mode selector: hedge mode (long and short positions of a symbol side by side)
    NetAndHedge = MultiPosition,
    // names 035's Welteno vendor uses: one netted position
    Combined = Netting,
    /// <summary>Positions netted by the broker (the ladder's position tools attach no SL/TP then).</summary>
    Broker = 150,
}
