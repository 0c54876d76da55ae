namespace 낙;

/// <summary>PnL formula; the settings store 0 or 1 and the code casts them.</summary>
internal enum PnlCalculationFormula
{
    /// <summary>Futures: the PnL percentage over the position's margin (0, the setting's default, is the price change).</summary>
    ROI = 1,
}
