namespace TradingPlatform.BusinessLayer;

/// <summary>An object whose work depends on the state of some connections; it is told when their state changes.</summary>
public interface IConnectionStateDependent
{
    ConnectionDependency GetConnectionStateDependency();

    void OnConnectionStateChanged(Connection connection, ConnectionStateChangedEventArgs e);
}
