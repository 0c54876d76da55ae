namespace TradingPlatform.BusinessLayer;

public partial class ConnectionStateChangedEventArgs : EventArgs
{
    public Connection Connection { get; }
    public ConnectionState OldState { get; }
    public ConnectionState NewState { get; }
    public ConnectionResult LastConnectionResult { get; }

    public ConnectionStateChangedEventArgs(Connection connection, ConnectionState oldState, ConnectionState newState, ConnectionResult lastConnectionResult)
    {
        this.Connection = connection;
        this.OldState = oldState;
        this.NewState = newState;
        this.LastConnectionResult = lastConnectionResult;
    }
}
