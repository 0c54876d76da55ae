namespace TradingPlatform.BusinessLayer;

/// <summary>Where an import task writes each batch of history (a file, a historical symbol's storage…).</summary>
public interface IHistoryDataReceiver
{
    void SaveHistory(HistoryHolder history);
}
