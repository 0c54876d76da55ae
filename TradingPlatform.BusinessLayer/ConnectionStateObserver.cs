namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Tells a dependent object when a connection it depends on reaches one of the watched states. Observers of higher
/// priority are told first.
/// </summary>
public sealed class ConnectionStateObserver : IDisposable
{
    private static readonly List<ConnectionStateObserver> observers = new();
    private static bool subscribed;

    private readonly IConnectionStateDependent dependent;
    private readonly HashSet<ConnectionState> states;

    public ConnectionStateObserverPriority Priority { get; }

    public ConnectionStateObserver(IConnectionStateDependent dependent, ConnectionStateObserverPriority priority, params ConnectionState[] states)
    {
        this.dependent = dependent;
        this.Priority = priority;
        this.states = new HashSet<ConnectionState>(states ?? Array.Empty<ConnectionState>());

        lock (observers)
        {
            observers.Add(this);
            if (!subscribed)
            {
                Core.Instance.Connections.ConnectionStateChanged += OnConnectionStateChanged;
                subscribed = true;
            }
        }
    }

    private static void OnConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
    {
        ConnectionStateObserver[] current;
        lock (observers)
            current = observers.OrderByDescending(o => o.Priority).ToArray();

        foreach (var observer in current)
            observer.Notify(e);
    }

    private void Notify(ConnectionStateChangedEventArgs e)
    {
        if (this.states.Count > 0 && !this.states.Contains(e.NewState))
            return;
        if (this.dependent.GetConnectionStateDependency()?.DependsOn(e.Connection?.Id) != true)
            return;

        try
        {
            this.dependent.OnConnectionStateChanged(e.Connection, e);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, nameof(ConnectionStateObserver));
        }
    }

    public void Dispose()
    {
        lock (observers)
            observers.Remove(this);
    }
}
