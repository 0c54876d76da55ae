namespace TradingPlatform.BusinessLayer;

/// <summary>What 046's time and sales reads of a symbol: its volume kind, how its quotes and history count toward delta,
/// the history download step, and a price cut to its last digits.</summary>
public partial class Symbol
{
    /// <summary>How live trades and quotes count toward delta: the symbol's own way.</summary>
    public DeltaCalculationType GetDeltaCalculationTypeForQuotes() => this.DeltaCalculationType;

    /// <summary>How history of the period counts toward delta: ticks carry the live flags, so the symbol's own way; bars
    /// carry no flags of trades, so their volume.</summary>
    public DeltaCalculationType GetDeltaCalculationTypeForHistory(Period period)
        => period.BasePeriod == BasePeriod.Tick ? this.DeltaCalculationType : DeltaCalculationType.Volume;

    /// <summary>The download step of the symbol's tick history.</summary>
    public TimeSpan GetHistoryDownloadingStep() => this.GetHistoryDownloadingStep(new HistoryAggregationTick(this.HistoryType));

    /// <summary>A formatted price cut to its last <paramref name="digits"/> digits (separators between them kept), e.g.
    /// 1.23456 to 3 digits is 456; a price of no more digits stays as it is.</summary>
    public string CutPrice(string formattedPrice, int digits)
    {
        if (string.IsNullOrEmpty(formattedPrice) || digits <= 0)
            return formattedPrice;
        int kept = 0;
        for (int i = formattedPrice.Length - 1; i >= 0; i--)
        {
            if (char.IsDigit(formattedPrice[i]) && ++kept == digits)
                return formattedPrice[i..];
        }
        return formattedPrice;
    }
}
