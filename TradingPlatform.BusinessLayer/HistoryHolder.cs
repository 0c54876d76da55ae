namespace TradingPlatform.BusinessLayer;

/// <summary>History a processor aggregates: the items, the request they answer and how far their loading got (percent).</summary>
public partial class HistoryHolder
{
    public IList<IHistoryItem> History { get; }
    public HistoryRequestParameters RequestParameters { get; }
    public int ProgressPercent { get; }

    public HistoryHolder(IList<IHistoryItem> history, HistoryRequestParameters requestParameters, int progressPercent)
    {
        this.History = history;
        this.RequestParameters = requestParameters;
        this.ProgressPercent = progressPercent;
    }
}
