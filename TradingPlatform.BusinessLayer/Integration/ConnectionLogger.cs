namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// A connection's debug log: each line goes to the core's loggers under the log's name, tagged with the connection.
/// Nothing is written after Dispose.
/// </summary>
public class ConnectionLogger : IDisposable
{
    private readonly string name;
    private readonly string connectionId;
    private volatile bool disposed;

    public ConnectionLogger(string name, string connectionId)
    {
        this.name = name;
        this.connectionId = connectionId;
    }

    public void Log(string message)
    {
        if (!this.disposed)
            Core.Instance.Loggers.Log(this.name, message, LoggingLevel.Verbose, this.connectionId);
    }

    public void Dispose() => this.disposed = true;
}
