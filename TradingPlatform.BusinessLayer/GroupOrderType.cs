namespace TradingPlatform.BusinessLayer;

/// <summary>How the orders of a multi-order request belong together.</summary>
public enum GroupOrderType
{
    /// <summary>Independent orders.</summary>
    Regular,
    /// <summary>One cancels the other.</summary>
    OCO,
    /// <summary>An entry with its stop-loss and take-profit.</summary>
    Bracket,
    /// <summary>One triggers the other: placed one after another.</summary>
    Oto,
    /// <summary>One cancels all: the first to fill cancels the rest.</summary>
    Oca,
    SingleCancelsAll = Oca,
}
