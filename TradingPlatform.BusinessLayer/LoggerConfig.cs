namespace TradingPlatform.BusinessLayer;

/// <summary>How a logger of its own is made: its name, the folder its files go to and where its entries are shown.</summary>
public class LoggerConfig
{
    public string LoggerName { get; set; }
    public string OutputFolderPath { get; set; }
    public LoggerScope Scope { get; set; }
}
