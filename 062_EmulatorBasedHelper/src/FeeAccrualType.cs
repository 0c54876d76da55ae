namespace EmulatorBasedHelper;

/// <summary>
/// Says how often the fee is charged for each trade.
/// </summary>
public enum FeeAccrualType
{
    PerSide,        // commission is accrued for each side of a trade (open and close)
    PerRound,       // commission is accrued once per trade (open and close)
    // The names 008's fee calculators use.
    Volume = PerSide,
    TurnOver = PerRound,
    // 007's simulation controls' names
    Trade = PerSide,
    Day = 10,
}
