namespace TradingPlatform.BusinessLayer;

public sealed partial class LoggersManager
{
    /// <summary>A logger of its own, writing to a file in the config's output folder (046's backtest results keep their strategy's log so).</summary>
    public ILogger GetLogger(LoggerConfig config) => new FolderLogger(config);
}
