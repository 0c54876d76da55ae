namespace TradingPlatform.BusinessLayer;

public partial class HistoryItemDom
{
    /// <summary>A copy of a snapshot with copies of its levels, so changing one book leaves the other as it was.</summary>
    public HistoryItemDom(HistoryItemDom other)
    {
        this.Bids = other.Bids.Select(l => new HistoryItemLevel2(l)).ToList();
        this.Asks = other.Asks.Select(l => new HistoryItemLevel2(l)).ToList();
        this.TicksLeft = other.TicksLeft;
    }
}
