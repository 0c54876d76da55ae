namespace TradingPlatform.BusinessLayer;

/// <summary>A future's contract: a continuous (rolling) contract or one with a definite expiry.</summary>
public enum FutureContractType
{
    Definite,
    Continuous,
    Individual = Definite,
    /// <summary>A contract without expiry.</summary>
    Perpetual = 100,
    /// <summary>Contracts on calendar-related expiries (index futures).</summary>
    CalendarRelated = 200,
    /// <summary>Contracts with regular expiry dates.</summary>
    RegularDates,
    /// <summary>Monthly contracts.</summary>
    Monthly,
    /// <summary>A calendar contract (the same as CalendarRelated, under the name 051 uses).</summary>
    Calendar = CalendarRelated,
    /// <summary>A calendar spread.</summary>
    CSpread = 300,
    /// <summary>A cash-settled contract (035's ProjectX).</summary>
    Cash = 400,
    /// <summary>A contract quoted and settled in the quoting currency.</summary>
    Linear = 400,
    /// <summary>A strategy of several legs (any spread), as against an outright.</summary>
    Spread = 500,
    /// <summary>A single contract (no strategy).</summary>
    Outright = Definite,
    FuturesContract = 600,
    NotDefined = 601,
    /// <summary>A weekly contract, which may trade under its own symbol id (011's MelviRio).</summary>
    WeekFuture = 602,
    // names 035's QUAREVIA vendor uses
    Active = Definite,
    Quarterly = 700, // the POC line's quarterly contracts
    Futures = Definite, // 022's COIN-M dated contracts
    // names 035's Welteno vendor uses: a commodity outright; a plain contract
    Commodity = Outright,
    Simple = Definite,
}
