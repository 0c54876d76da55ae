namespace 낙;

/// <summary>The price a trigger or PnL is computed from; the values are the ones the settings store (1, 2).</summary>
internal enum PnlCalculationPrice
{
    낒냰낾 = 2,

    /// <summary>Futures: the mark price (the PnL price setting's default, 1; 2 is the last price).</summary>
    MarkPrice = 1,
}
