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
}
