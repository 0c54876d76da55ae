using System.Reflection;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class ConnectionInfo
{
    /// <summary>The id of the default connection this one was listed as (its name).</summary>
    public string ConnectionId { get; set; }
    public string Description { get; set; }
    public string Group { get; set; }
    public bool AllowCreateCustomConnections { get; set; }
    public ConnectionState InitialState { get; set; }
    public IList<ConnectionInfoLink> Links { get; set; } = new List<ConnectionInfoLink>();
    public string DocsUrl { get; set; }

    /// <summary>The part assembly whose vendor offers this connection.</summary>
    public Assembly VendorAssembly { get; set; }
}
