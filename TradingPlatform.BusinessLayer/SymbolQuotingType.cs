namespace TradingPlatform.BusinessLayer;

/// <summary>How the quantity of an instrument is counted.</summary>
public enum SymbolQuotingType
{
    LotSize,
    Money,
    Fixed,
    /// <summary>Quantities are in the product asset, prices in the quoting asset.</summary>
    Quote = 100,
    /// <summary>Prices are per one unit of the product.</summary>
    CentsPerUnit,
    /// <summary>Quantities are in ticks: one unit is worth TickCost per TickSize of price.</summary>
    Ticks,
    /// <summary>Price quoted per unit of the base asset.</summary>
    PerUnit = 200,
    /// <summary>Bid and ask are both quoted.</summary>
    TwoSided = 300,
    /// <summary>Prices move in the symbol's minimal increments (its tick list).</summary>
    MinimalIncrement = 400,
    /// <summary>Prices move in ticks, each tick worth the tick cost of the symbol's variable tick list.</summary>
    TickCost,
    /// <summary>Prices are full prices moving in the symbol's tick size.</summary>
    FullPrice = 500,
    MinUnits = 600,
    /// <summary>Quoted as a plain price (044).</summary>
    Price = 700,
    Normal,
    /// <summary>Quantities in lots of the symbol's lot size (035's Oanda name).</summary>
    Simple = LotSize,
    /// <summary>Quantities in contracts, each worth the tick cost per tick (035's ProjectX futures).</summary>
    PerContract = TickCost,
    FuturesStyle = 800,
    /// <summary>The currency exposure's names: quantities in lots of the lot size; in ticks of the variable tick list's tick cost.</summary>
    QuotingByTicks = LotSize,
    QuotingByVariableTicks = TickCost,
    /// <summary>Quoting by tick size and tick cost (the details panels' name).</summary>
    TickSize = TickCost,
    // names 035's QUAREVIA vendor uses
    PerTick = TickCost,
    Currency = Money, // the option desk's name: priced in money through the underlier's tick cost
    // names 035's Welteno vendor uses: futures in contracts worth the tick cost; options quoted in percent
    Nominal = TickCost,
    Percentage = 900,
}
