namespace TradingPlatform.BusinessLayer;

/// <summary>A source of history an import task reads batch by batch (a symbol's vendor, a file…).</summary>
public interface IHistoryDataProvider
{
    /// <summary>True once the last batch was given.</summary>
    bool AllDataAlreadyProvided { get; }

    /// <summary>How far the reading got, as text.</summary>
    string ProgressValue { get; }

    event Action<string> ProgressChanged;

    /// <summary>The next batch, or null when a step gave no items.</summary>
    HistoryHolder GetHistory(CancellationToken cancellationToken);
}
