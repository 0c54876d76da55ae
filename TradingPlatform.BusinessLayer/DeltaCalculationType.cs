namespace TradingPlatform.BusinessLayer;

/// <summary>How a trade's side (for the delta of volume analysis) is found: from its aggressor flag or from the tick direction.</summary>
public enum DeltaCalculationType
{
    AggressorFlag,
    TickDirection,
    /// <summary>Delta from the volume of each side.</summary>
    Volume = 100,
    /// <summary>Delta from the price of the underlying asset.</summary>
    UnderlyingAssetPrice,
    Percents,
    NoDelta,
    /// <summary>Change given as an absolute price difference.</summary>
    Absolute = 200,
    /// <summary>Delta from each trade on its own (036 sets it on its symbols).</summary>
    INDIVIDUAL = 300,
    /// <summary>Delta as for a derivative: from each trade's aggressor side.</summary>
    Derivative = 400,
    /// <summary>The plain delta: by the trade's aggressor flag.</summary>
    Simple = AggressorFlag,
    NoDeltaCalculation = NoDelta,
    /// <summary>Delta by the direction of each price change, unit by unit, where trades carry no aggressor side (035's Oanda name).</summary>
    Unit = TickDirection,
    /// <summary>Delta by the quote's tick direction: up-ticks buy, down-ticks sell (031's power trades).</summary>
    Quote = TickDirection,
    BlackScholes = 500,
    // the volume-analysis files' names: delta by the trades' bid/ask (aggressor) side, or intraday by the tick direction
    BidAsk = AggressorFlag,
    IntraDay = TickDirection,
    // the DOM surface's names: delta from tick data (the aggressor flag), from quotes (the tick direction)
    TickData = AggressorFlag,
    Quotes = TickDirection,
    // the DOM model's recent cumulative levels: delta by the aggressor flag, or by the tick direction
    Aggressor = AggressorFlag,
    Tick = TickDirection,
}
