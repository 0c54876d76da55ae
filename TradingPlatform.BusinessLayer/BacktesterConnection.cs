namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The settings of a connection that opens a saved backtest result (035's BacktestResultVendor): the folder of the
/// result and the symbols its history is read from. The names are those the vendor's connection parameters carry.
/// </summary>
public static class BacktesterConnection
{
    public const string DataDirectoryPath = nameof(DataDirectoryPath);
    public const string HistorySource = nameof(HistorySource);
}
