namespace TradingPlatform.BusinessLayer;

public class ConnectionConnectingProgressChangedEventArgs : EventArgs
{
    public Connection Connection { get; }
    public int Progress { get; }

    public ConnectionConnectingProgressChangedEventArgs(Connection connection, int progress)
    {
        this.Connection = connection;
        this.Progress = progress;
    }
}
