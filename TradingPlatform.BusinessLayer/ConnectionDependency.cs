namespace TradingPlatform.BusinessLayer;

public enum ConnectionDependencyBehavior
{
    /// <summary>Depends on no connection.</summary>
    None,
    /// <summary>Depends on every connection.</summary>
    Total,
    /// <summary>Depends on the listed connections.</summary>
    NonNull,
    // 046's order entry: the saved orders' symbols' connections
    DependOnAllSymbolsConnections = NonNull,
    WarningIfAnyDependentConnectionIsDisconnected = NonNull,
    SpecifiedConnections = NonNull,
    /// <summary>Depends on the listed connections, all of which it needs connected.</summary>
    AllConnected,
    /// <summary>The table plugin's name: its rows' connections and its own, all needed connected.</summary>
    RequireSameSourceForAll = AllConnected,
    /// <summary>Depends on the listed connections, those of the objects it holds (the heat map's symbols).</summary>
    Parent = NonNull,
    /// <summary>Waits for the listed connections to start (needs them connected).</summary>
    WaitingStart = AllConnected,
    /// <summary>Depends on the listed connections (hidden while they are offline).</summary>
    HideWhenOffline = NonNull,
    /// <summary>Needs any one connection established (the crypto balances panel).</summary>
    IfAtLeastOneConnectionEstablished = Total,
    /// <summary>Depends on the listed connections, any of them (the synthetics screen: its synthetics' legs).</summary>
    AnyConnection = NonNull,
    /// <summary>Needs any one connection established (the account overview panel).</summary>
    RequireAtLeastOneConnected = Total,
    // 046's Market Replay / Trading Simulator panels: the listed connections
    OnlyOnePluginInstance = NonNull,
    ActiveConnectionsOnlyForStart = NonNull,
    Disable = None, // the copy-trading panel's name (lct)
    DependOn = NonNull, // 046's sessions manager: the listed connections
    AllCases = NonNull, // the risk panel's name (its assignments' connections, every state change)
    /// <summary>Depends on the listed connections, any of them (046's backtest panel: its symbols' connections).</summary>
    OneOrMore = NonNull,
    /// <summary>Independent of the listed connections (046's option watchlist: its paper legs' connections).</summary>
    ExcludeConnections = 20,
    DetachFromAll = NonNull, // 046's chart panel: its symbols' and their history symbols' connections
}

/// <summary>Which connections an object depends on: none, all, or the listed ones.</summary>
public class ConnectionDependency
{
    public ConnectionDependencyBehavior Behavior { get; init; }
    public string[] DependentConnectionsIds { get; init; } = Array.Empty<string>();

    public static ConnectionDependency NoDependency => new() { Behavior = ConnectionDependencyBehavior.None };
    public static ConnectionDependency TotalDependency => new() { Behavior = ConnectionDependencyBehavior.Total };

    public bool DependsOn(string connectionId) => this.Behavior switch
    {
        ConnectionDependencyBehavior.Total => true,
        ConnectionDependencyBehavior.NonNull or ConnectionDependencyBehavior.AllConnected => this.DependentConnectionsIds?.Contains(connectionId) == true,
        _ => false,
    };
}
