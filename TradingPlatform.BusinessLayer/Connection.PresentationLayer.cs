using System.Diagnostics;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Connection
{
    /// <summary>The vendor's ping time of the last ping (null before one).</summary>
    public TimeSpan? PingTime { get; private set; }

    /// <summary>How long the last ping took from here and back (null before one).</summary>
    public TimeSpan? RoundTripTime { get; private set; }

    /// <summary>Pings the vendor, keeps its times and tells the connections' listeners.</summary>
    public PingResult UpdatePing()
    {
        var watch = Stopwatch.StartNew();
        var result = this.Ping();
        watch.Stop();
        if (result.State == PingEnum.Connected)
        {
            this.PingTime = result.PingTime;
            this.RoundTripTime = watch.Elapsed;
        }
        else
        {
            this.PingTime = null;
            this.RoundTripTime = null;
        }
        Core.Instance.Connections.OnPingUpdated();
        return result;
    }

    /// <summary>The futures of a root or underlier the vendor offers (symbols of this connection).</summary>
    public IList<Symbol> GetFutureContracts(GetFutureContractsRequestParameters parameters)
    {
        if (!this.Connected)
            return new List<Symbol>();
        return (this.Vendor.GetFutureContracts(parameters) ?? new List<MessageSymbolInfo>())
            .Select(info => this.BusinessObjects.GetSymbol(info.Id) ?? new Symbol(ToMessageSymbol(info), this))
            .ToList();
    }
}

public partial class ConnectionInfo
{
    /// <summary>The state of the connection made from this info (disconnected where none is).</summary>
    public ConnectionState ConnectionState => Core.Instance.Connections.All.FirstOrDefault(c => c.Id == this.Id)?.State ?? ConnectionState.Disconnected;

    /// <summary>Whether the user keeps this connection among the favourites.</summary>
    public bool IsFavourite { get; set; }
}

public sealed partial class ConnectionsManager
{
    /// <summary>A connection's ping times changed.</summary>
    public event Action PingUpdated;

    /// <summary>A connection was renamed.</summary>
    public event Action<ConnectionInfo> ConnectionInfoRenamed;

    internal void OnPingUpdated() => this.PingUpdated?.Invoke();

    /// <summary>Renames a connection and tells the listeners.</summary>
    public void Rename(ConnectionInfo info, string name)
    {
        info.Name = name;
        this.ConnectionInfoRenamed?.Invoke(info);
    }
}

public sealed partial class ConnectionsManager
{
    /// <summary>The connection of that id (null where there is none).</summary>
    public Connection this[string connectionId] => connectionId == null ? null : this.All.FirstOrDefault(c => c.Id == connectionId);
}
