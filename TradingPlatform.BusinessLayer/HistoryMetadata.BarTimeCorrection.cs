namespace TradingPlatform.BusinessLayer;

/// <summary>Moves a bar's time as the vendor's history needs; false when it leaves the time as it is.</summary>
public delegate bool BarTimeCorrectionDelegate(Symbol symbol, DateTime dateTime, out DateTime correctedDateTime);

public partial class HistoryMetadata
{
    /// <summary>The vendor's correction of bar times (null: none).</summary>
    public BarTimeCorrectionDelegate BarTimeCorrectionHandler { get; set; }
}
