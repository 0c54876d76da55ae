using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>History of a symbol from its connection, for an import or export task: the requested range is read in
/// the symbol's download steps, one step per batch, oldest first.</summary>
public class HistoryDataSymbolProvider : IHistoryDataProvider
{
    private readonly Symbol symbol;
    private readonly HistoryRequestParameters parameters;
    private readonly Interval<DateTime>[] steps;
    private int next;

    public HistoryDataSymbolProvider(Symbol symbol, HistoryRequestParameters parameters)
    {
        this.symbol = symbol;
        this.parameters = parameters;
        var to = parameters.ToTime == default ? Core.Instance.TimeUtils.DateTimeUtcNow : parameters.ToTime;
        this.steps = new Interval<DateTime>(parameters.FromTime, to).Split(symbol.GetHistoryDownloadingStep(parameters.Aggregation)).ToArray();
    }

    public bool AllDataAlreadyProvided => this.next >= this.steps.Length;

    public string ProgressValue => this.steps.Length == 0 ? 1.ToString("P0") : ((double)this.next / this.steps.Length).ToString("P0");

    public event Action<string> ProgressChanged;

    public HistoryHolder GetHistory(CancellationToken cancellationToken)
    {
        if (this.AllDataAlreadyProvided)
            return null;
        var step = this.steps[this.next];
        var request = new HistoryRequestParameters(this.parameters)
        {
            Symbol = this.symbol,
            FromTime = step.From,
            ToTime = step.To,
            CancellationToken = cancellationToken
        };
        var items = this.symbol.GetHistory(request).ToList();
        this.next++;
        this.ProgressChanged?.Invoke(this.ProgressValue);
        return items.Count == 0 ? null : new HistoryHolder(items, request, (int)(100L * this.next / this.steps.Length));
    }
}
