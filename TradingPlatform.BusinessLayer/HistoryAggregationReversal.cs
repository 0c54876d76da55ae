namespace TradingPlatform.BusinessLayer;

/// <summary>Reversal bars: a bar grows by Length and a new one begins after a move of ReversalLength against it.</summary>
public partial class HistoryAggregationReversal : HistoryAggregation
{
    public int Length { get; }
    public int ReversalLength { get; }
    public HistoryProcessorReversalCalculationType CalculationType { get; }

    public HistoryAggregationReversal(int length, int reversalLength, HistoryProcessorReversalCalculationType calculationType, HistoryType historyType = HistoryType.Last)
        : base(historyType)
    {
        this.Length = length;
        this.ReversalLength = reversalLength;
        this.CalculationType = calculationType;
    }
}
